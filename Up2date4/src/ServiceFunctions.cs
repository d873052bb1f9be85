/*
 * Controls Windows services through ServiceController for the stop, update and restart sequence.
 * StopService finds the service by exact name and blocks until it stops. Meanwhile a 30-second
 * timer raises ServiceTimeout. StartService starts a stopped service and waits up to 30 seconds
 * for it to run.
 */
using System;
using System.ServiceProcess;
using System.Timers;

namespace Up2date4
{

    static class ServiceFunctions
    {
        /// <summary>
        /// Shared by all StopService calls; its handler is attached when a stop begins and removed
        /// at the end, so handlers don't pile up across calls.
        /// </summary>
        public static Timer ServiceTimer = new Timer();

        public delegate void ServiceStoppedEventHandler();
        public static event ServiceStoppedEventHandler ServiceStopped;

        public delegate void ServiceStartedEventHandler();
        public static event ServiceStartedEventHandler ServiceStarted;

        public delegate void ServiceTimeoutEventHandler();
        public static event ServiceTimeoutEventHandler ServiceTimeout;

        public static bool StopService(string ServiceName)
        {

            bool returnValue;
            try
            {
                ServiceController serviceobj = getServiceByName(ServiceController.GetServices(), ServiceName);
                if (serviceobj != null)
                {
                    // A running service that accepts stop is stopped, and one already stopped
                    // counts as success; any other state, such as a pending transition, returns
                    // false.
                    if (serviceobj.CanStop & serviceobj.Status == ServiceControllerStatus.Running)
                    {
                        ServiceTimer.Elapsed += ServiceTimer_Elapsed;
                        ServiceTimer.Interval = 30000;
                        ServiceTimer.Start();
                        serviceobj.Stop();

                        // Waits with no time limit; the timer repeats every 30 seconds and only
                        // reports through ServiceTimeout, never ending the wait.
                        serviceobj.WaitForStatus(ServiceControllerStatus.Stopped);
                        returnValue = true;
                    }
                    else if (serviceobj.Status == ServiceControllerStatus.Stopped)
                    {
                        returnValue = true;
                    }
                    else
                    {
                        returnValue = false;
                    }
                }
                else
                {
                    returnValue = false;
                }

            }
            catch (Exception ex)
            {
                returnValue = false;
            }
            // Runs on every path, failures included.
            ServiceTimer.Stop();
            ServiceTimer.Elapsed -= ServiceTimer_Elapsed;
            return returnValue;
        }

        public static bool StartService(string ServiceName)
        {

            bool returnValue = false;
            try
            {
                ServiceController serviceobj = new ServiceController();
                serviceobj.ServiceName = ServiceName;
                // Only a stopped service is started. If it is not running within 30 seconds,
                // WaitForStatus throws and the catch leaves the result false.
                if (serviceobj.Status == ServiceControllerStatus.Stopped)
                {
                    serviceobj.Start();
                    serviceobj.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
                    returnValue = true;
                }
                else
                {
                    returnValue = false;
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine("Error in StartService " + ex.Message);
            }
            return returnValue;
        }

        public static void ServiceTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {

                // The local copy keeps the event from turning null between check and call; this
                // runs on a timer thread, and handler exceptions are discarded.
                ServiceTimeoutEventHandler handler = ServiceTimeout;
                if (handler != null)
                {
                    handler();
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Exact, case-sensitive ordinal match; returns the first service with this name, or null.
        /// </summary>
        public static ServiceController getServiceByName(ServiceController[] Services, string ServiceName)
        {
            ServiceController returnValue;
            try
            {
                foreach (ServiceController item in Services)
                {
                    if (string.CompareOrdinal(item.ServiceName, ServiceName) == 0)
                    {
                        return item;
                    }
                }
                returnValue = null;

            }
            catch (Exception ex)
            {
                returnValue = null;
            }
            return returnValue;
        }


        public static bool CheckForServiceByName(string ServiceName)
        {
            bool returnValue;
            try
            {
                ServiceController[] services = ServiceController.GetServices();

                returnValue = false;
                for (int x = 0; x < services.Length; x++)
                {
                    // Uppercasing both sides makes this match ignore case, unlike
                    // getServiceByName.
                    if (string.CompareOrdinal(services[x].ServiceName.ToUpper(), ServiceName.ToUpper()) == 0)
                    {
                        returnValue = true;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                returnValue = false;
            }
            return returnValue;
        }

    }
}
