/*
 * Maps one machine login session between an SPF IObject that carries the IMMSLinkedIn interface
 * and a plain model whose machine, program and user links are held both as UIDs and as navigation
 * properties. CopyFrom reads the client, work type, state, start time, exception and routine
 * fields, normalises the machine state along the way, and stamps the read time. CopyTo writes
 * seven of those fields back and reports whether the base or any field write returned true. A
 * value that reads back as null leaves its property as it was, so a partly filled object updates
 * only what it holds.
 */
using RENVATECStrings;
using SPF.Client;
using SPF.Client.Actions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RENVATEC.Data
{
    /// <summary>
    /// The RENVATECLinkedIn stores all login information for the machines.
    /// </summary>
    public class RENVATECLinkedIn : RENVATECModel
    {
        public string RENVATECLinkedInClientIP { get; set; }
        public string RENVATECLinkedInClientName { get; set; }
        /// <summary>
        /// 目前機台狀態
        /// </summary>
        public RENVATECMachineStates RENVATECLinkedInMPState { get; set; }
        public bool RENVATECLinkedInIsOnline { get; set; }
        /// <summary>
        /// 進入Execute狀態時間
        /// </summary>
        public DateTime RENVATECLinkedInExecuteStartTime { get; set; }
        /// <summary>
        /// 目前信道作業種類
        /// </summary>
        public RENVATECWorkType RENVATECLinkedInWorkType { get; set; }
        /// <summary>
        /// Exception訊息
        /// </summary>
        public string RENVATECLinkedInException { get; set; }
        /// <summary>
        /// AG程式名稱
        /// </summary>
        public string RENVATECLinkedInRoutineName { get; set; }
        /// <summary>
        /// Using用途說明
        /// </summary>
        public string RENVATECLinkedInUsingPurpose { get; set; }
        /// <summary>
        /// 判斷目前狀態是否為繁忙Execute或Using
        /// </summary>
        public bool IsStatusBusyInExecution { get; set; }
        /// <summary>
        /// ServerDate
        /// </summary>
        public System.DateTime ServerDateTimeNow { get; set; }
        /// <summary>
        /// RENVATECMachineUID
        /// </summary>
        public string RENVATECMachineUID { get; set; }
        /// <summary>
        /// RENVATECLinkedIn和MMSMachine的關聯
        /// </summary>
        public virtual RENVATECMachine RENVATECMachine { get; set; }
        /// <summary>
        /// MAPPS File Name
        /// </summary>
        public string RENVATECProgramUID { get; set; }
        /// <summary>
        /// MAPPS Program
        /// </summary>
        public virtual RENVATECProgram RENVATECProgram { get; set; }
        /// <summary>
        /// User Name
        /// </summary>
        public string RENVATECUserUID { get; set; }
        /// <summary>
        /// User
        /// </summary>
        public virtual RENVATECUser RENVATECUser { get; set; }
        /// <summary>
        /// Neither CopyFrom nor CopyTo reads or writes this value, so it holds whatever callers set
        /// on the instance.
        /// </summary>
        public double RENVATECProgramExecutionMinutes { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public RENVATECLinkedIn()
            : base()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="UID"></param>
        public RENVATECLinkedIn(string UID)
            : base(UID)
        {
        }

        /// <summary>
        /// Constructor 
        /// </summary>
        /// <param name="obj"></param>
        public RENVATECLinkedIn(IObject obj) : base(obj) { }

        /// <summary>
        /// Copy properties values from IObject
        /// </summary>
        /// <param name="obj"></param>
        public override void CopyFrom(IObject obj)
        {
            // Each read asks GetPropertyValue for one IMMSLinkedIn property with a target type. A
            // null result is treated as absent and the property keeps its current value.
            object value;
            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInClientIP", typeof(string));
            if (value != null) { RENVATECLinkedInClientIP = (string)value; }

            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInClientName", typeof(string));
            if(value != null) { RENVATECLinkedInClientName = (string)value; }

            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInWorkType", typeof(RENVATECWorkType));
            if (value != null) { RENVATECLinkedInWorkType = (RENVATECWorkType)value; }

            // The state is first read as the RENVATECMachineStates enum. Only when that yields
            // null does the else branch retry it as a string, which covers the Using and
            // ExecuteIdle labels.
            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInMPState", typeof(RENVATECMachineStates));
            if (value != null)
            {
                RENVATECLinkedInMPState = (RENVATECMachineStates)value;

                // IsStatusBusyInExecution is only ever set to true here; an Idle or other enum
                // value leaves it at whatever it already held.
                if (RENVATECLinkedInMPState == RENVATECMachineStates.Execute)
                {
                    IsStatusBusyInExecution = true;
                }
            }
            else
            {
                value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInMPState", typeof(string));

                // String.Equals returns false for null, so a missing state falls through both
                // branches and leaves the state and busy flag unchanged. The comparison ignores
                // case, so "using" also matches.
                if (String.Equals((string)value, "Using", StringComparison.CurrentCultureIgnoreCase))
                {
                    // Using is folded into Execute, with the busy flag cleared and the purpose
                    // text read. For example, a string state "Using" with purpose "setup" gives
                    // state Execute, IsStatusBusyInExecution false and
                    // RENVATECLinkedInUsingPurpose "setup".
                    RENVATECLinkedInMPState = RENVATECMachineStates.Execute;
                    IsStatusBusyInExecution = false;

                    value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInUsingPurpose", typeof(string));
                    if (value != null) RENVATECLinkedInUsingPurpose = (string)value;
                }
                else if (String.Equals((string)value, "ExecuteIdle", StringComparison.CurrentCultureIgnoreCase))
                {
                    // ExecuteIdle becomes plain Idle with the busy flag cleared; any other string
                    // matches neither branch and changes nothing.
                    RENVATECLinkedInMPState = RENVATECMachineStates.Idle;
                    IsStatusBusyInExecution = false;
                }
            }

            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInExecuteStartTime", typeof(DateTime));
            if (value != null) { RENVATECLinkedInExecuteStartTime = (DateTime)value; }

            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInException", typeof(string));
            if (value != null) { RENVATECLinkedInException = (string)value; }

            value = GetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInRoutineName", typeof(string));
            if (value != null) { RENVATECLinkedInRoutineName = (string)value; }

            // Stamped in UTC on every call, whether or not any property was found, so it records
            // when this instance was last refreshed rather than any value from the object.
            ServerDateTimeNow = DateTime.UtcNow;
        }

        /// <summary>
        /// Copy properties to IObject 
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool CopyTo(IObject obj)
        {
            // The non-short-circuit | runs every SetPropertyValue even after an earlier one
            // returned true. UsingPurpose, ServerDateTimeNow, IsStatusBusyInExecution, the
            // execution minutes and the UID links are not written.
            return (base.CopyTo(obj)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInClientIP", typeof(string), RENVATECLinkedInClientIP)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInClientName", typeof(string), RENVATECLinkedInClientName)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInWorkType", typeof(RENVATECWorkType), RENVATECLinkedInWorkType)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInMPState", typeof(RENVATECMachineStates), RENVATECLinkedInMPState)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInExecuteStartTime", typeof(DateTime), RENVATECLinkedInExecuteStartTime)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInException", typeof(string), RENVATECLinkedInException)
                | SetPropertyValue(obj, "IMMSLinkedIn", "RENVATECLinkedInRoutineName", typeof(string), RENVATECLinkedInRoutineName));            
        }
    }
}
