/*
 * Holds nested types and static state shared by BulkProcess: a per-user log folder path, static
 * lock objects, a certificate policy, a permission flag struct, shell change-notification enums
 * and a small upload result struct. The lock objects are static, so every BulkProcess instance
 * that locks on the same object waits on all the others.
 */
using System;
using System.IO;
using System.Net;
using System.Web.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml.XPath;
using System.Timers;
using System.Data.OleDb;
using System.Windows.Forms;

namespace RalvoRio.Lorravel
{
    internal partial class BulkProcess
    {
        /// <summary>
        /// Resolves to the current user's ApplicationData folder followed by WebStorage, and ends
        /// with a separator so a file name can be appended directly, for example
        /// ...\WebStorage\app.log on Windows.
        /// </summary>
        private static string logpath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + "WebStorage" + Path.DirectorySeparatorChar;
        /// <summary>
        /// Static, so there is one per process, and a lock on it is held across all BulkProcess
        /// instances.
        /// </summary>
        private static object locker1 = new object();
        //EventHandling拍
        private static object locker3 = new object();
        //BigPackger拍
        private static object lockerBigPacker = new object();
        //行事歷用拍
        private static object lockerCalendar = new object();
        //書籤用拍
        private static object lockerBookmark = new object();
        //協同作業夾用拍
        private static object lockerCollaboration = new object();
        //企業共享資料夾用拍
        private static object lockerTeam = new object();
        //備份now write
        private static object lockerBackupNow = new object();
        //專案空間用拍
        private static object lockerProjectSpace = new object();
        //只接受沒有錯誤的憑証
        internal class TrustAllCertificatePolicy : ICertificatePolicy
        {
            public TrustAllCertificatePolicy()
            {
            }

            /// <summary>
            /// Only the problem code decides the result: 0 gives true and any nonzero code gives
            /// false, while sp, cert and req are never inspected.
            /// </summary>
            public bool CheckValidationResult(ServicePoint sp, X509Certificate cert, WebRequest req, int problem)
            {
                return problem == 0;
            }
        }

        //存取權限
        private struct PrivilegeRight
        {
            //給這個user看的到的
            public bool CanWrite;
            public bool CanRead;
            public bool CanCreate;
            public bool CanDelete;
            //給這個user看不到的
            public bool CanWriteT;
            public bool CanReadT;
            public bool CanCreateT;
            public bool CanDeleteT;
            /// <summary>
            /// Sets all eight flags to true whatever value AllTrue has, whereas a
            /// default-constructed value has every flag false.
            /// </summary>
            public PrivilegeRight(bool AllTrue){
                CanWrite=true;
                CanRead=true;
                CanCreate=true;
                CanDelete=true;
                CanWriteT=true;
                CanReadT=true;
                CanCreateT=true;
                CanDeleteT=true;
            }
        }

        // Describes the event that has occurred.
        public enum HChangeNotifyEventID
        {
            SHCNE_RENAMEITEM = 0x1,
            SHCNE_CREATE = 0x2,
            SHCNE_DELETE = 0x4,
            SHCNE_MKDIR = 0x8,
            SHCNE_RMDIR = 0x10,
            SHCNE_MEDIAINSERTED = 0x20,
            SHCNE_MEDIAREMOVED = 0x40,
            SHCNE_DRIVEREMOVED = 0x80,
            SHCNE_DRIVEADD = 0x100,
            SHCNE_NETSHARE = 0x200,
            SHCNE_NETUNSHARE = 0x400,
            SHCNE_ATTRIBUTES = 0x800,
            SHCNE_UPDATEDIR = 0x1000,
            SHCNE_UPDATEITEM = 0x2000,
            SHCNE_SERVERDISCONNECT = 0x4000,
            SHCNE_UPDATEIMAGE = 0x8000,
            SHCNE_DRIVEADDGUI = 0x10000,
            SHCNE_RENAMEFOLDER = 0x20000,
            SHCNE_FREESPACE = 0x40000,
            SHCNE_EXTENDED_EVENT = 0x4000000,
            SHCNE_ASSOCCHANGED = 0x8000000,
            /// <summary>
            /// This and the two masks below combine several of the single-bit values above, so test
            /// an event against them with bitwise AND rather than equality.
            /// </summary>
            SHCNE_DISKEVENTS = 0x2381F,
            SHCNE_GLOBALEVENTS = 0xC0581E0,
            SHCNE_ALLEVENTS = 0x7FFFFFFF,
        }

        // Flags indicating the meaning of the dwItem1 and dwItem2 parameters.
        public enum HChangeNotifyFlags
        {
            /// <summary>
            /// Values 0x0 to 0x6 are type codes rather than single bits (0x3 equals 0x1 OR 0x2), so
            /// compare them by value, while the two FLUSH values are higher bits OR'd onto a type
            /// code.
            /// </summary>
            SHCNF_DWORD = 0x3,
            SHCNF_IDLIST = 0x0,
            SHCNF_PATHA = 0x1,
            SHCNF_PATHW = 0x5,
            SHCNF_PRINTERA = 0x2,
            SHCNF_PRINTERW = 0x6,
            SHCNF_FLUSH = 0x1000,
            SHCNF_FLUSHNOWAIT = 0x2000
        }

        private enum LOGCONFIG
        {
            normal = 0,
            backup = 1,
            sync = 2
        }

        /// <summary>
        /// A default value has Status 0 and UpoadOK false.
        /// </summary>
        public struct uploadFile_Return
        {
            public Int32 Status;
            public Boolean UpoadOK;
        }
    }
}
