/*
 * Sends a reboot or power-off command on a background thread, guarded by a one-second timer that
 * calls Device.Instance.Shutdown if the command call has not returned by then.
 */
using System.Threading;

namespace WindowsMobile
{
    public class PowerDevice
    {
        private enum POWER{
            Reboot =0x01,
            PowerOFF =0x02
        };

        public void Reboot()
        {
            Thread thread = new Thread(new ParameterizedThreadStart(SetPower));
            thread.Start(POWER.Reboot);
        }

        public void PowerOFF()
        {
            Thread thread = new Thread(new ParameterizedThreadStart(SetPower));
            thread.Start(POWER.PowerOFF);
        }

        private void SetPower(object obj)
        {
            POWER power = (POWER)obj;
            // Started before the command so that, if Invoke blocks for at least 1000 ms,
            // timer_Elapsed runs Shutdown; stopping it after a quicker return keeps Shutdown from
            // running.
            System.Timers.Timer timer = new System.Timers.Timer(1000.0);
            timer.Elapsed+=new System.Timers.ElapsedEventHandler(timer_Elapsed);
            timer.Start();

            switch (power)
            {
                case POWER.Reboot:
                    Device.Instance.Command.Invoke(Function.Reboot, null);
                    break;
                case POWER.PowerOFF:
                    Device.Instance.Command.Invoke(Function.PowerOFF, null);
                    break;
            }

            timer.Stop();
        }

        private void timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            System.Timers.Timer timer = sender as System.Timers.Timer;
            // The timer repeats by default, so it is stopped here to keep Elapsed from firing
            // again every second.
            timer.Stop();
            Device.Instance.Shutdown();
        }
    }
}
