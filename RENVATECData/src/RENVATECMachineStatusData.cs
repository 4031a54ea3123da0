/*
 * Holds one timed status interval of a machine, and separately the total time spent in each state,
 * with busy and login time derived from those totals.
 */
using System;

namespace RENVATEC.Data
{
    public class RENVATECMachineStatusData
    {
        public DateTime RENVATECStatusStartTime { get; set; }
        public DateTime RENVATECStatusEndTime { get; set; }
        public RENVATECMachineStates RENVATECMachineStatus { get; set; }
        
        public RENVATECMachineStatusData(DateTime startTime, DateTime endTime, RENVATECMachineStates status)
        {
            this.RENVATECStatusStartTime = startTime;
            this.RENVATECStatusEndTime = endTime;
            this.RENVATECMachineStatus = status;
        }
    }

    public class RENVATECMachineStatusTimes
    {
        public double IdleTime { get; set; }
        public double NetExecuteTime { get; set; }
        public double ExecuteTime { get; set; }
        public double ExceptionTime { get; set; }
        public double UsingTime { get; set; }
        public double BusyTime
        {
            // Busy time adds net execute time and using time; ExecuteTime is not part of it.
            get { return NetExecuteTime + UsingTime; }
        }
        public double LoginTime
        {
            // For idle 10, execute 30, net execute 25, exception 5 and using 5, busy is 30 and
            // login is 45; ExecuteTime does not enter either sum.
            get { return IdleTime + BusyTime + ExceptionTime; }
        }

        /// <summary>
        /// In the argument order, executeTime comes before netExecuteTime, so passing them swapped
        /// changes BusyTime and LoginTime.
        /// </summary>
        public RENVATECMachineStatusTimes(double idleTime, double executeTime, double netExecuteTime, double exceptionTime, double usingTime)
        {
            IdleTime = idleTime;
            ExecuteTime = executeTime;
            NetExecuteTime = netExecuteTime;
            ExceptionTime = exceptionTime;
            UsingTime = usingTime;
        }
    }
}
