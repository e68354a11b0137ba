/*
 * Wraps the WinMM PlaySound function: Play forwards a sound name and caller-chosen flags with a
 * zero module handle, and StopPlay passes null with SND_PURGE. The flag fields are instance ints
 * that callers combine with OR, for example SND_ASYNC | SND_FILENAME = 0x20001.
 */
using System;
using System.Runtime.InteropServices;

namespace RalvoRio.WinApi
{
    public class WSounds
    {

        [DllImport("WinMM.dll")]
        public static extern bool PlaySound(string fname, Int32 Mod, Int32 flag);

        public void Play(string fname, Int32 SoundFlags)
        {
            PlaySound(fname, 0, SoundFlags);
        }
        public void StopPlay()
        {
            PlaySound(null, 0, SND_PURGE);
        }

        public int SND_ASYNC = 0x1;//異步播放,播放後立即返回
        public int SND_FILENAME = 0x20000;//不用註冊表,第二個參數包含文件名或該參數引用的內存映射文件
        public int SND_MEMORY = 0x4;//播放內存中的數組
        public int SND_PURGE = 0x40;//停止所有與調用任務相關的聲音
    }
}
