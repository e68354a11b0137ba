using System.Windows.Forms;

namespace obsaZaDLL
{
    /// <summary>
    /// The window that links a local folder to a collaboration: opened for one product's user
    /// (PF, SAPI) with what to do (StartMode, "ADD_LP" = add this local path) and the folder.
    /// </summary>
    public class FormCollaboration : Form
    {
        public PublicFunction PF;
        public ServerAPI SAPI;
        public string StartMode = "";
        public string LocalPath = "";
    }
}
