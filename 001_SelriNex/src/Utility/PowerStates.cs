using Microsoft.Win32;

namespace SelriNex.Utility
{
    /// <summary>
    /// Raises "Entering Suspend" when the machine goes to sleep and "Resume Automatic" when it
    /// wakes, from the framework's power-mode notice.
    /// </summary>
    public class PowerStates
    {
        public delegate void PowerStateHender(string state);
        public event PowerStateHender PowerStateEvent;

        public PowerStates()
        {
            SystemEvents.PowerModeChanged += new PowerModeChangedEventHandler(PowerModeChanged);
        }

        void PowerModeChanged(object sender, PowerModeChangedEventArgs e)
        {
            string state = null;
            if (e.Mode == PowerModes.Suspend)
            {
                state = "Entering Suspend";
            }
            else if (e.Mode == PowerModes.Resume)
            {
                state = "Resume Automatic";
            }
            if (state != null && PowerStateEvent != null)
            {
                PowerStateEvent(state);
            }
        }
    }
}
