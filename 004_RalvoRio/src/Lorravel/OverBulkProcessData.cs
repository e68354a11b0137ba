/*
 * Holds an offline event counter and an error flag, which the constructor sets to 0 and false.
 */
using System.Web;
using System.Web.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml.XPath;
using System.Timers;
using System.Data.OleDb;
using System.Windows.Forms;

namespace RalvoRio.Lorravel
{
	internal class OverBulkProcessData
	{
		public long EventInOffLine;
		public bool getAllChangeSeq999ERR;
		public OverBulkProcessData()
		{
			EventInOffLine = 0;
			getAllChangeSeq999ERR = false;
		}
	}
}
