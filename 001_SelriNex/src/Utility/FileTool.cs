/*
 * Deletes the files in one folder, not its subfolders, that were last written more than a given
 * number of days ago. The two variants differ only in the time they measure age from: the current
 * moment or midnight today. DeleteOldLog applies the midnight variant to the application's log
 * folder under local app data and to its natnl subfolder.
 */
using System;
using System.Windows.Forms;
using System.IO;
namespace SelriNex.Utility
{
    public class FileTool
    {
        /// <summary>
        /// Age is taken from DateTime.Now and compared in fractional days, and it must be strictly
        /// greater to delete. With beforedays 7, a file written 7.5 days ago is deleted and one
        /// written 6.9 days ago is kept. Returns false only when the folder is missing; exceptions
        /// from Delete are not caught.
        /// </summary>
        public static bool beforeNOWDelete(string dirPath, int beforedays)
        {
            //在执行方法之前进行检查是否存在该目录
            if (Directory.Exists(dirPath))
            {
                DirectoryInfo di = new DirectoryInfo(dirPath);
                //列出文件的目录下的所有文件
                foreach (FileInfo fi in di.GetFiles())
                {
                    //获取文件的时间
                    DateTime dt = fi.LastWriteTime;
                    //获取今天的时间
                    DateTime dtNow = DateTime.Now;
                    //验证
                    if ((dtNow - dt).TotalDays > beforedays)
                    {
                        fi.Delete();

                    }
                }

            }
            else
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Age is measured from the start of today, so each age is smaller by the time already past
        /// today. A file written today has a negative age and is never deleted. With beforedays 0,
        /// a file written at 23:00 yesterday (about 0.04 days) is deleted.
        /// </summary>
        public static bool beforeDelete(string dirPath, int beforedays)
        {
            //在执行方法之前进行检查是否存在该目录
            if (Directory.Exists(dirPath))
            {
                DirectoryInfo di = new DirectoryInfo(dirPath);
                //列出文件的目录下的所有文件
                foreach (FileInfo fi in di.GetFiles())
                {
                    //获取文件的时间
                    DateTime dt = fi.LastWriteTime;
                    //获取今天的时间
                    DateTime dtNow = DateTime.Today;
                    //验证
                    if ((dtNow - dt).TotalDays > beforedays)
                    {
                        fi.Delete();

                    }
                }

            }
            else
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// The results of both calls are ignored, so this always returns true.
        /// </summary>
        public static bool DeleteOldLog(int beforedays)
        {
            beforeDelete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\", beforedays);
            beforeDelete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\natnl", beforedays);
            return true;
        }


    }
}
