using System;
using System.Collections.Generic;
using System.Linq;

namespace RENVATEC.Data
{
	public partial class RENVATECDao
	{
		#region Create chart data

		/// <summary>
		/// Create machine status times
		/// </summary>
		/// <param name="machine"></param>
		/// <returns></returns>
		private RENVATECMachineStatusTimes CreateMachineStatusTimes(RENVATECMachine machine)
		{
			// Totals start from the stored utilizations, and the login-record figures below are
			// added on top, so both sources must cover disjoint time ranges.
			var machineStatusTimes = CreateMachineStatusTimesByUtilizations(machine);

			foreach (var loginRecord in machine.RENVATECLoginKindRecords)
			{
				foreach (var executeRecord in loginRecord.RENVATECExecuteRecords)
				{
					// validate
					if (ValidateExecuteRecordDate(executeRecord, loginRecord.RENVATECLoginKindRecordStartTime, loginRecord.RENVATECLoginKindRecordEndTime))
					{
						// calculate execute time
						var totalSeconds = (executeRecord.RENVATECExecuteRecordEndTime - executeRecord.RENVATECExecuteRecordStartTime).TotalSeconds;

						// ExecuteTime is gross time, including exception and idle time inside the
						// run; the net value is added separately below.
						machineStatusTimes.ExecuteTime = machineStatusTimes.ExecuteTime + totalSeconds;
					}
				}
			}

			var loginStatusTimeDictionary = CreateMachineStatusTimesByLogins(machine.RENVATECLoginKindRecords);
			// When there is no login breakdown, only the utilization totals and gross execute time
			// are returned.
			if (loginStatusTimeDictionary == null)
			{
				return machineStatusTimes;
			}

			// Each state is added only when present, because a missing key would throw on
			// indexing.
			if (loginStatusTimeDictionary.Keys.Contains(RENVATECMachineStates.Idle))
				machineStatusTimes.IdleTime = machineStatusTimes.IdleTime + loginStatusTimeDictionary[RENVATECMachineStates.Idle];

			if (loginStatusTimeDictionary.Keys.Contains(RENVATECMachineStates.Execute))
				machineStatusTimes.NetExecuteTime = machineStatusTimes.NetExecuteTime + loginStatusTimeDictionary[RENVATECMachineStates.Execute];

			if (loginStatusTimeDictionary.Keys.Contains(RENVATECMachineStates.Error))
				machineStatusTimes.ExceptionTime = machineStatusTimes.ExceptionTime + loginStatusTimeDictionary[RENVATECMachineStates.Error];

			if (loginStatusTimeDictionary.Keys.Contains(RENVATECMachineStates.Using))
				machineStatusTimes.UsingTime = machineStatusTimes.UsingTime + loginStatusTimeDictionary[RENVATECMachineStates.Using];

			return machineStatusTimes;
		}

		/// <summary>
		/// Create MachineStatusTimes by machine utilizations
		/// </summary>
		/// <param name="machine"></param>
		/// <returns></returns>
		private RENVATECMachineStatusTimes CreateMachineStatusTimesByUtilizations(RENVATECMachine machine)
		{
			double idleTime = 0;
			double executeTime = 0;
			double netExecuteTime = 0;
			double exceptionTime = 0;
			double usingTime = 0;

			foreach (var utilization in machine.RENVATECUtilizations)
			{
				// Idle is login time not spent executing, in exception or in use, plus idle time
				// inside executions. For example, login 100, execution 40, exception 10, using 20
				// and execute-idle 5 give 100-40-10-20+5 = 35.
				idleTime = idleTime + utilization.TotalLoginTime - utilization.TotalExecutionTime - utilization.TotalExceptionTime - utilization.TotalUsingTime + utilization.TotalExecuteIdleTime;
				executeTime = executeTime + utilization.TotalExecutionTime;
				// Net execution removes the exception and idle parts inside executions. For
				// example, 40-3-5 = 32.
				netExecuteTime = netExecuteTime + utilization.TotalExecutionTime - utilization.TotalExecuteExceptionTime - utilization.TotalExecuteIdleTime;
				// Exceptions outside and inside executions are both counted as exception time.
				exceptionTime = exceptionTime + utilization.TotalExceptionTime + utilization.TotalExecuteExceptionTime;
				usingTime = usingTime + utilization.TotalUsingTime;
			}

			return new RENVATECMachineStatusTimes(idleTime, executeTime, netExecuteTime, exceptionTime, usingTime);
		}

		/// <summary>
		/// Set machine login kind records and utilizations
		/// </summary>
		/// <param name="machines"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private void SetMachinesRecords(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
		{
			// Spans under three days are built entirely from raw login records. Longer spans use
			// raw records only for a partial first and last day and stored utilizations for the
			// whole days between. For example, day 1 10:00 to day 5 15:00 reads raw records for
			// [day 1 10:00, day 2 00:00) and [day 5 00:00, day 5 15:00), and utilizations for [day
			// 2, day 5).
			var span = endDate - startDate;
			if (span.Days < 3)
			{
				SetMachinesLoginKindRecords(machines, startDate, endDate);
				return;
			}

			var newStartDate = startDate;
			var newEndDate = endDate;

			// Only the hour is checked, so a start within the first hour of a day counts as
			// midnight and gets no raw-record slice.
			if (startDate.Hour > 0)
			{
				// has meaning when users query the data of every day
				var newStartDate2 = startDate.AddDays(1).Date;
				SetMachinesLoginKindRecords(machines, startDate, newStartDate2);
				newStartDate = newStartDate2;
			}
			if (endDate.Hour > 0)
			{
				// has meaning when users query the data of every day
				var newEndDate2 = endDate.Date;
				// Records are cleared only when the head slice above did not run, so head-slice
				// records are kept and the tail slice is appended to them.
				SetMachinesLoginKindRecords(machines, newEndDate2, endDate, startDate.Hour <= 0);
				newEndDate = newEndDate2;
			}

			// This runs after the login-record calls because SetMachinesLoginKindRecords empties
			// RENVATECUtilizations on each machine it matches.
			SetRENVATECUtilizations(machines, newStartDate, newEndDate);
		}

		/// <summary>
		/// Create User rate chart data
		/// </summary>
		/// <param name="users"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		/// <param name="workTimeUnit"></param>
		private IList<RENVATECReportData> CreateUserRateData(List<RENVATECUser> users, DateTime startDate, DateTime endDate, string workTimeUnit)
		{
			IList<RENVATECReportData> userRateDatas = new List<RENVATECReportData>();
			if (users == null || users.Count == 0)
			{
				return userRateDatas;
			}

			// Get LoginKindRecords for users
			SetUsersRecords(users, startDate, endDate);

			foreach (var user in users)
			{
				double loginTime = 0;
				double executeTime = 0;

				// Get machines login time and execute time by UserUtilizations
				foreach (var userUtilization in user.RENVATECUserUtilizations)
				{
					loginTime = loginTime + userUtilization.TotalUserLoginTime;
					executeTime = executeTime + userUtilization.TotalUserExecuteTime + userUtilization.TotalUserUsingTime;
				}

				// Get machines login time and execute time by LoginRecords
				var loginUtilization = CreateUtilizationByLoginRecords(user);
				loginTime = loginTime + loginUtilization.TotalUserLoginTime;
				executeTime = executeTime + loginUtilization.TotalUserExecuteTime + loginUtilization.TotalUserUsingTime;

				// Create ReportData
				var userRateData = CreateReportDataForUserRate(user, loginTime, executeTime, workTimeUnit);
				userRateDatas.Add(userRateData);
			}

			return userRateDatas;
		}

		/// <summary>
		/// Set user login kind records and utilizations
		/// </summary>
		/// <param name="users"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private void SetUsersRecords(List<RENVATECUser> users, DateTime startDate, DateTime endDate)
		{
			// Same split as SetMachinesRecords: raw login records for short spans and for partial
			// edge days, user utilizations for the whole days between.
			var span = endDate - startDate;
			if (span.Days < 3)
			{
				SetUsersLoginKindRecords(users, startDate, endDate);
				return;
			}

			var newStartDate = startDate;
			var newEndDate = endDate;

			if (startDate.Hour > 0)
			{
				var newStartDate2 = startDate.AddDays(1).Date;
				SetUsersLoginKindRecords(users, startDate, newStartDate2);
				newStartDate = newStartDate2;
			}
			if (endDate.Hour > 0)
			{
				var newEndDate2 = endDate.Date;
				// Records are cleared only when the head slice did not run, so both edge slices
				// end up in the same list.
				SetUsersLoginKindRecords(users, newEndDate2, endDate, startDate.Hour <= 0);
				newEndDate = newEndDate2;
			}

			SetRENVATECUserUtilizations(users, newStartDate, newEndDate);
		}

		/// <summary>
		/// Create MeasQualified chart data
		/// </summary>
		/// <param name="machines"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECReportData> CreateMeasQualifiedChartData(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
		{
			var reportDatas = new List<RENVATECReportData>();

			if (machines == null)
			{
				return reportDatas;
			}

			machines.ForEach(p =>
			{
				var reportData = new RENVATECReportData()
				{
					Name = p.Name
				};
				reportDatas.Add(reportData);
			});

			// null judge
			if (reportDatas.Count == 0)
			{
				return reportDatas;
			}

			var reports = GetRENVATECReports(machines, startDate, endDate);
			var reportsGroup = reports.GroupBy(p => p.MachineName);

			// Groups are enumerated and indexed by position. A machine with no reports keeps its
			// Data and Data2 at their initial values.
			for (var i = 0; i < reportsGroup.Count(); i++)
			{
				var countQualified = 0;
				var countUnQualified = 0;
				foreach (var report in reportsGroup.ElementAt(i).ToList())
				{
					// Qualified
					if (report.IsAllDimensionsInTolerance)
					{
						countQualified++;
					}
					// UnQualified
					else
					{
						countUnQualified++;
					}
				}

				var machine = machines.FirstOrDefault(p => p.Name == reportsGroup.ElementAt(i).Key);
				// A group whose name matches no machine is written to index 0.
				var machineIndex = machine != null ? machines.IndexOf(machine) : 0;
				reportDatas[machineIndex].Data = countQualified;
				reportDatas[machineIndex].Data2 = countUnQualified;
			}

			return reportDatas;
		}

		/// <summary>
		/// Create MeasQualified chart data
		/// </summary>
		/// <param name="dateFilter"></param>
		private List<RENVATECReportData> CreateMeasQualifiedChartDataByFilter(string dateFilter)
		{
			var result = new List<RENVATECReportData>();

			if (string.IsNullOrEmpty(dateFilter))
			{
				return result;
			}

			// Today : return the newest 30 machines reports datetime withing today
			if (dateFilter == "today")
			{
				var machines = new List<RENVATECMachine>(MachineRepository);
				// Only the first 30 machines, in repository order, are charted for today.
				if (machines.Count > 30)
				{
					machines = machines.GetRange(0, 30);
				}

				// To query today reports data
				var currentDate = DateTime.Parse(DateTime.UtcNow.ToString("yyyy-MM-dd"));
				return CreateMeasQualifiedChartData(machines, currentDate, currentDate.AddDays(1));
			}

			var nowDate = DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd"));
			var endTime = nowDate.AddDays(1);
			DateTime startTime;

			// This month : return the newest days withing this month
			if (dateFilter == "thisMonth")
			{
				dateFilter = "Day";
				// The first day of the current month. For example, the 17th gives AddDays(-16).
				startTime = nowDate.AddDays(1 - nowDate.Day);
			}
			// This year : return the newest 12 months report datetime withing this year 
			else if (dateFilter == "thisYear")
			{
				dateFilter = "Month";
				// January 1 of the current year. For example, 17 May gives AddMonths(-4) and then
				// AddDays(-16).
				startTime = nowDate.AddMonths(1 - nowDate.Month).AddDays(1 - nowDate.Day);
			}
			// This week : return the newest 7 days withing this week
			else
			{
				// Any filter value other than "today", "thisMonth" or "thisYear" is treated as
				// this week.
				dateFilter = "Day";
				// DayOfWeek has Sunday = 0. Mapping Sunday to 7 makes the week start on Monday.
				// For example, Wednesday (3) gives AddDays(-2).
				var dateWeek = Convert.ToInt32(nowDate.DayOfWeek.ToString("d"));
				if (dateWeek == 0)
				{
					dateWeek = 7;
				}
				startTime = nowDate.AddDays(1 - dateWeek);
			}

			// To query reports data
			return GetRENVATECReportsByFilter(startTime, endTime, dateFilter);
		}

		#endregion

		#region Create data

		/// <summary>
		/// Create MachineStatusDatas with loginKindRecord
		/// Sort by start time
		/// </summary>
		/// <param name="loginKindRecord"></param>
		private List<RENVATECMachineStatusData> CreateMachineStatusDatasInLogin(RENVATECLoginKindRecord loginKindRecord)
		{
			var loginStatusDatas = new List<RENVATECMachineStatusData>();
			var result = new List<RENVATECMachineStatusData>();

			var startDate = loginKindRecord.RENVATECLoginKindRecordStartTime;
			var endDate = loginKindRecord.RENVATECLoginKindRecordEndTime;

			// Status data of execute
			var executeRecords = loginKindRecord.RENVATECExecuteRecords;
			var executeStatusDatas = CreateStatusDatasForExecute(executeRecords, startDate, endDate);
			if (executeStatusDatas.Count > 0)
			{
				result.AddRange(executeStatusDatas);
			}

			// Status data of exception
			var exceptions = loginKindRecord.RENVATECExceptions;
			var exceptionStatusDatas = CreateStatusDatasForException(exceptions, startDate, endDate);
			if (exceptionStatusDatas.Count > 0)
			{
				result.AddRange(exceptionStatusDatas);
			}

			// Status data of user
			var usingRecords = loginKindRecord.RENVATECUsingRecords;
			var usingStatusDataList = CreateStatusDatasForUsingRecords(usingRecords, startDate, endDate);
			if (usingStatusDataList.Count > 0)
			{
				result.AddRange(usingStatusDataList);
			}

			// Login only
			if (result.Count == 0 && loginKindRecord.RENVATECLoginKindRecordStartTime < loginKindRecord.RENVATECLoginKindRecordEndTime)
			{
				loginStatusDatas.Add(new RENVATECMachineStatusData(loginKindRecord.RENVATECLoginKindRecordStartTime, loginKindRecord.RENVATECLoginKindRecordEndTime, RENVATECMachineStates.Idle));
				return loginStatusDatas;
			}

			loginStatusDatas.AddRange(result);

			// Status data of idle
			var idleStatusDatas = CreateStatusDatasForIdle(loginKindRecord, result);
			if (idleStatusDatas.Count > 0)
			{
				loginStatusDatas.AddRange(idleStatusDatas);
			}

			return loginStatusDatas;
		}

		/// <summary>
		/// Create StatusDatas for idle
		/// </summary>
		/// <param name="loginKindRecord">loginKindRecord</param>
		/// <param name="loginStatusDatas">loginStatusDatas</param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForIdle(RENVATECLoginKindRecord loginKindRecord, List<RENVATECMachineStatusData> loginStatusDatas)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (loginStatusDatas == null || loginStatusDatas.Count == 0)
			{
				return result;
			}

			// Blocks are sorted by start time. A gap is emitted only when one block ends before
			// the next begins, so overlapping blocks produce no idle block.
			var onEvents = loginStatusDatas.OrderBy(p => p.RENVATECStatusStartTime);
			// The leading gap runs from login start to the first block, and the trailing gap runs
			// from the last block in sort order to login end.
			if (loginKindRecord.RENVATECLoginKindRecordStartTime < onEvents.FirstOrDefault().RENVATECStatusStartTime)
			{
				result.Add(new RENVATECMachineStatusData(loginKindRecord.RENVATECLoginKindRecordStartTime, onEvents.FirstOrDefault().RENVATECStatusStartTime, RENVATECMachineStates.Idle));
			}

			for (var i = 0; i < onEvents.Count() - 1; i++)
			{
				if (onEvents.ElementAt(i).RENVATECStatusEndTime < onEvents.ElementAt(i + 1).RENVATECStatusStartTime)
				{
					result.Add(new RENVATECMachineStatusData(onEvents.ElementAt(i).RENVATECStatusEndTime, onEvents.ElementAt(i + 1).RENVATECStatusStartTime, RENVATECMachineStates.Idle));
				}
			}

			if (onEvents.LastOrDefault().RENVATECStatusEndTime < loginKindRecord.RENVATECLoginKindRecordEndTime)
			{
				result.Add(new RENVATECMachineStatusData(onEvents.LastOrDefault().RENVATECStatusEndTime, loginKindRecord.RENVATECLoginKindRecordEndTime, RENVATECMachineStates.Idle));
			}

			return result;
		}

		/// <summary>
		/// Create StatusDatas for execute
		/// </summary>
		/// <param name="executes"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForExecute(IList<RENVATECExecuteRecord> executes, DateTime startDate, DateTime endDate)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (executes == null || executes.Count == 0)
			{
				return result;
			}

			foreach (var executeRecord in executes)
			{
				// Validate data
				if (!ValidateExecuteRecordDate(executeRecord, startDate, endDate))
				{
					continue;
				}

				// Get status datas of exception
				var exceptionStatusDatas = CreateStatusDatasForException(executeRecord.RENVATECExceptions, executeRecord.RENVATECExecuteRecordStartTime, executeRecord.RENVATECExecuteRecordEndTime);

				// Get status datas of idle
				var idleStatusDatas = CreateStatusDatasForExecuteIdle(executeRecord.RENVATECExecuteIdleRecords, executeRecord.RENVATECExecuteRecordStartTime, executeRecord.RENVATECExecuteRecordEndTime);

				// Merge
				var allStatusDatas = new List<RENVATECMachineStatusData>();
				if (exceptionStatusDatas.Count > 0)
				{
					allStatusDatas.AddRange(exceptionStatusDatas);
				}
				if (idleStatusDatas.Count > 0)
				{
					allStatusDatas.AddRange(idleStatusDatas);
				}

				// An execute record that contains exception or idle blocks is split: Execute
				// blocks fill only the gaps around them, and the inner blocks are added unchanged.
				// For example, a run from 10:00 to 11:00 with an exception from 10:20 to 10:30
				// gives Execute 10:00–10:20, Error 10:20–10:30 and Execute 10:30–11:00.
				if (allStatusDatas.Count > 0)
				{
					var executeStart = executeRecord.RENVATECExecuteRecordStartTime;
					var executeEnd = executeRecord.RENVATECExecuteRecordEndTime;
					var allStatusOrderByTime = allStatusDatas.OrderBy(p => p.RENVATECStatusStartTime);

					if (executeStart < allStatusOrderByTime.FirstOrDefault().RENVATECStatusStartTime)
					{
						result.Add(new RENVATECMachineStatusData(executeStart, allStatusOrderByTime.FirstOrDefault().RENVATECStatusStartTime, RENVATECMachineStates.Execute));
					}

					for (var i = 0; i < allStatusOrderByTime.Count() - 1; i++)
					{
						if (allStatusOrderByTime.ElementAt(i).RENVATECStatusEndTime < allStatusOrderByTime.ElementAt(i + 1).RENVATECStatusStartTime)
						{
							result.Add(new RENVATECMachineStatusData(allStatusOrderByTime.ElementAt(i).RENVATECStatusEndTime, allStatusOrderByTime.ElementAt(i + 1).RENVATECStatusStartTime, RENVATECMachineStates.Execute));
						}
					}

					if (allStatusOrderByTime.LastOrDefault().RENVATECStatusEndTime < executeEnd)
					{
						result.Add(new RENVATECMachineStatusData(allStatusOrderByTime.LastOrDefault().RENVATECStatusEndTime, executeEnd, RENVATECMachineStates.Execute));
					}

					result.AddRange(allStatusDatas);
				}
				else
				{
					// An execute record with no inner blocks becomes a single block, but only when
					// it has a positive length.
					if (executeRecord.RENVATECExecuteRecordStartTime < executeRecord.RENVATECExecuteRecordEndTime)
					{
						result.Add(new RENVATECMachineStatusData(executeRecord.RENVATECExecuteRecordStartTime, executeRecord.RENVATECExecuteRecordEndTime, RENVATECMachineStates.Execute));
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Create StatusDatas for exception
		/// </summary>
		/// <param name="exceptions"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForException(IList<RENVATECException> exceptions, DateTime startDate, DateTime endDate)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (exceptions == null || exceptions.Count == 0)
			{
				return result;
			}

			foreach (var tempException in exceptions)
			{
				// Validate data
				if (!ValidateExceptionDate(tempException, startDate, endDate))
				{
					continue;
				}

				var statusData = new RENVATECMachineStatusData(tempException.RENVATECExceptionStartTime, tempException.RENVATECExceptionEndTime, RENVATECMachineStates.Error);
				result.Add(statusData);
			}

			return result;
		}

		/// <summary>
		/// Create StatusDatas for user
		/// </summary>
		/// <param name="usingRecords"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForUsingRecords(IList<RENVATECUsingRecord> usingRecords, DateTime startDate, DateTime endDate)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (usingRecords == null || usingRecords.Count == 0)
			{
				return result;
			}

			foreach (var usingRecord in usingRecords)
			{
				// Validate data
				if (!ValidateUsingRecordDate(usingRecord, startDate, endDate))
				{
					continue;
				}

				var statusData = new RENVATECMachineStatusData(usingRecord.RENVATECUsingStartTime, usingRecord.RENVATECUsingEndTime, RENVATECMachineStates.Using);
				result.Add(statusData);
			}

			return result;
		}

		/// <summary>
		/// Create StatusDatas for executeIdle
		/// </summary>
		/// <param name="executeIdles"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForExecuteIdle(IList<RENVATECExecuteIdleRecord> executeIdles, DateTime startDate, DateTime endDate)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (executeIdles == null || executeIdles.Count == 0)
			{
				return result;
			}

			foreach (var executeIdle in executeIdles)
			{
				// Validate data
				if (!ValidateExecuteIdleDate(executeIdle, startDate, endDate))
				{
					continue;
				}

				var statusData = new RENVATECMachineStatusData(executeIdle.RENVATECExecuteIdleStartTime, executeIdle.RENVATECExecuteIdleEndTime, RENVATECMachineStates.Idle);
				result.Add(statusData);
			}

			return result;
		}

		/// <summary>
		/// Create StatusDatas for inService
		/// </summary>
		/// <param name="services"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECMachineStatusData> CreateStatusDatasForInService(IList<RENVATECInService> services, DateTime startDate, DateTime endDate)
		{
			var result = new List<RENVATECMachineStatusData>();

			// null judge
			if (services == null || services.Count == 0)
			{
				return result;
			}

			foreach (var inservice in services)
			{
				// Validate data
				if (!ValidateInServiceDate(inservice, startDate, endDate))
				{
					continue;
				}

				var statusData = new RENVATECMachineStatusData(inservice.RENVATECInServiceStartTime, inservice.RENVATECInServiceEndTime, RENVATECMachineStates.Service);
				result.Add(statusData);
			}

			return result;
		}

		#endregion

		#region Some get methods

		/// <summary>
		/// Get the count of reports of an execute record
		/// </summary>
		/// <param name="objExecuteRecord"></param>
		private int GetRENVATECReportCount(SPF.Client.Schema.Interface.IObject objExecuteRecord)
		{
			if (objExecuteRecord == null)
			{
				return 0;
			}

			// to get reports list
			var objReports = GetEnd2Objects(objExecuteRecord, "RENVATECExecuteReport", default(SPF.Client.Schema.Collection.ExpandRelationSource));

			// A null report list counts as zero.
			return objReports == null ? 0 : objReports.Count;
		}

		/// <summary>
		/// Get status name for machineStatus
		/// </summary>
		/// <param name="status"></param>
		/// <returns></returns>
		private string GetMachineStatusString(RENVATECMachineStates status)
		{
			string machineState;
			switch (status)
			{
				case RENVATECMachineStates.PowerDown:
					return machineState = "Powered down";
				case RENVATECMachineStates.Execute:
					return machineState = "Busy";
				case RENVATECMachineStates.Error:
					return machineState = "Exception";
				case RENVATECMachineStates.Idle:
				// Using, Service and any other state are labelled "Idle".
				default:
					return machineState = "Idle";
			}
		}

		/// <summary>
		/// Get execute record time
		/// </summary>
		/// <param name="executeRecords"></param>
		private double GetExecuteRecordTotalTime(List<RENVATECExecuteRecord> executeRecords)
		{
			if (executeRecords == null || executeRecords.Count == 0)
			{
				return 0;
			}

			double totalSeconds = 0;
			foreach (var executeRecord in executeRecords)
			{
				var seconds = (executeRecord.RENVATECExecuteRecordEndTime - executeRecord.RENVATECExecuteRecordStartTime).TotalSeconds;

				// Zero or negative durations are skipped, so reversed records add nothing.
				if (seconds > 0.0)
				{
					totalSeconds = totalSeconds + seconds;
				}
			}

			return totalSeconds;
		}

		/// <summary>
		/// Get using record time
		/// </summary>
		/// <param name="usingRecords"></param>
		private double GetUsingRecordTotalTime(List<RENVATECUsingRecord> usingRecords)
		{
			if (usingRecords == null || usingRecords.Count == 0)
			{
				return 0;
			}

			double totalSeconds = 0;
			foreach (var usingRecord in usingRecords)
			{
				var seconds = (usingRecord.RENVATECUsingEndTime - usingRecord.RENVATECUsingStartTime).TotalSeconds;

				if (seconds > 0.0)
				{
					totalSeconds = totalSeconds + seconds;
				}
			}

			return totalSeconds;
		}

		/// <summary>
		/// Get machine valid queried days
		/// </summary>
		/// <param name="machine"></param>
		/// <param name="startLocalDate"></param>
		/// <param name="endLocalDate"></param>
		/// <param name="queryDays"></param>
		private double GetMachineValidQueriedDays(RENVATECMachine machine, DateTime startLocalDate, DateTime endLocalDate, int queryDays = 0)
		{
			if (machine == null)
			{
				return 0;
			}
			var pstartDate = machine.RENVATECMachinePurchaseDate;
			// With queryDays 0, the span is clipped to the purchase date and counted in working
			// days. Otherwise the result is the smaller of queryDays and the inclusive day count
			// from purchase to end. For example, a purchase 3 days before end gives 4.
			if (queryDays == 0)
			{
				// Machine's puschase date is later than the end date
				if (DateTime.Compare(pstartDate, endLocalDate) >= 0)
				{
					return 0;
				}

				// Machine's purchase date is later than the start date
				if (DateTime.Compare(pstartDate, startLocalDate) > 0)
				{
					startLocalDate = pstartDate.Date;
				}

				return GetMachineQuerieWorkingDays(machine, startLocalDate, endLocalDate);
			}
			else
			{
				double validDays = queryDays;
				var span = endLocalDate - pstartDate;
				var totalLoginDays = span.Days + 1;
				if (totalLoginDays < queryDays)
				{
					validDays = totalLoginDays;
				}

				return validDays;
			}
		}

		/// <summary>
		/// Get machine valid queried seconds
		/// </summary>
		/// <param name="machine"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		/// <param name="workTime"></param>
		private double GetMachineValidQueriedSeconds(RENVATECMachine machine, DateTime startDate, DateTime endDate, string workTime = "str24Hours")
		{
			var queryDays = GetMachineValidQueriedDays(machine, startDate, endDate);

			// if the standard time is zero, use 24 hours
			if (IsZero(machine.RENVATECMachineStandardTime))
			{
				workTime = "str24Hours";
			}
			var workingTime = 0.0;
			if (string.Equals(workTime, "stdHours"))
			{
				// For example, a standard time of 8 hours over 5 days gives 8 × 5 × 3600 = 144000
				// seconds.
				workingTime = machine.RENVATECMachineStandardTime * queryDays * 3600;
			}
			else
			{
				workingTime = queryDays * 24 * 3600;
			}

			return workingTime;
		}

		/// <summary>
		/// Create a reportData for machine rate
		/// </summary>
		/// <param name="machine"></param>
		/// <param name="totalLoginTime"></param>
		/// <param name="totalExecuteTime"></param>
		/// <param name="totalTime"></param>
		private RENVATECReportData CreateReportDataForMachineRate(RENVATECMachine machine, double totalLoginTime, double totalExecuteTime, double totalTime)
		{
			var machineReportData = new RENVATECReportData
			{
				Name = machine.Name
			};

			// Percentages are left unset when the total time is zero. For example, login 7200 over
			// 14400 gives 50.
			if (!IsZero(totalTime))
			{
				machineReportData.Data = System.Math.Round((totalLoginTime / totalTime) * 100, 2);
				machineReportData.Data2 = System.Math.Round((totalExecuteTime / totalTime) * 100, 2);
			}

			return machineReportData;
		}

		/// <summary>
		/// Create a reportData for machine effective
		/// </summary>
		/// <param name="machine"></param>
		/// <param name="machineStatusTimes"></param>
		/// <param name="totalQueryTime"></param>
		private RENVATECReportData CreateReportDataForMachineEffective(RENVATECMachine machine, RENVATECMachineStatusTimes machineStatusTimes, double totalQueryTime)
		{
			var machineReportData = new RENVATECReportData
			{
				Name = machine.Name
			};

			if (machineStatusTimes.IdleTime > 0)
			{
				machineReportData.Data = System.Math.Round(machineStatusTimes.IdleTime / totalQueryTime * 100, 2);
			}
			if (machineStatusTimes.BusyTime > 0)
			{
				machineReportData.Data2 = System.Math.Round(machineStatusTimes.BusyTime / totalQueryTime * 100, 2);
			}
			if (machineStatusTimes.ExceptionTime > 0)
			{
				machineReportData.Data3 = System.Math.Round(machineStatusTimes.ExceptionTime / totalQueryTime * 100, 2);
			}

			// Power Down
			var powerDown = totalQueryTime - machineStatusTimes.LoginTime;
			if (powerDown > 0)
			{
				machineReportData.Data4 = System.Math.Round((powerDown) / totalQueryTime * 100, 2);
			}

			return machineReportData;
		}

		/// <summary>
		/// Create a reportData for user work
		/// </summary>
		/// <param name="user"></param>
		/// <param name="totalLoginTime"></param>
		/// <param name="totalExecuteTime"></param>
		/// <param name="workTimeUnit"></param>
		private RENVATECReportData CreateReportDataForUserRate(RENVATECUser user, double totalLoginTime, double totalExecuteTime, string workTimeUnit)
		{
			var userReportData = new RENVATECReportData
			{
				Name = user.Name
			};
			// Results are in hours unless the unit is exactly "Minutes".
			var divisor = 3600;
			if (string.Equals(workTimeUnit, "Minutes"))
			{
				divisor = 60;
			}

			userReportData.Data = System.Math.Round(totalLoginTime / divisor, 2);
			userReportData.Data2 = System.Math.Round(totalExecuteTime / divisor, 2);

			return userReportData;
		}
		#endregion

		#region Common

		/// <summary> 
		/// Is zero?
		/// </summary>
		/// <param name="data">double</param>
		private bool IsZero(double data)
		{
			// Tolerance of 1e-6 absorbs floating-point remainders from the summed seconds.
			return System.Math.Abs(data) < 0.000001;
		}

		/// <summary>
		/// Get machine working days between start time and end time
		/// </summary>
		/// <param name="machine">RENVATECMahcine</param>
		/// <param name="startLocalDate">start date</param>
		/// <param name="endLocalDate">end date</param>
		private double GetMachineQuerieWorkingDays(RENVATECMachine machine, DateTime startLocalDate, DateTime endLocalDate)
		{
			var notWorkingDays = machine.GetNonWorkingDays();
			// The factory calendar replaces the machine's own non-working days when the machine
			// flag is off.
			if (!machine.RENVATECMachineWorkingDaysFlag && _currentRENVATECFactory != null)
			{
				notWorkingDays = _currentRENVATECFactory.GetNonWorkingDays();
			}

			if (notWorkingDays.Count == 0)
			{
				// With no non-working days, whole days are counted including time of day. For
				// example, 10:00 to 09:00 four days later counts 3.
				return (endLocalDate - startLocalDate).Days;
			}
			// More than six non-working weekdays means no working days.
			if (notWorkingDays.Count > 6)
			{
				return 0;
			}
			startLocalDate = startLocalDate.Date;
			endLocalDate = endLocalDate.Date;

			double days = 0;
			// Counts the dates in [start, end) whose weekday is not a non-working day. For
			// example, Mon to next Mon with Sat and Sun off gives 5.
			while (endLocalDate > startLocalDate)
			{
				var nWorking = false;
				foreach (var tDay in notWorkingDays)
				{
					if (startLocalDate.DayOfWeek == tDay)
					{
						nWorking = true;
						break;
					}
				}

				startLocalDate = startLocalDate.AddDays(1);
				if (!nWorking)
				{
					days++;
				}
			}

			return days;
		}

		/// <summary>
		/// Convert string to UTC datetime
		/// </summary>
		/// <param name="strDate">StringDate</param>
		private DateTime ConvertToUtc(string strDate)
		{
			var myDate = System.DateTime.UtcNow;
			// Unparsable input falls back to the current UTC time.
			if (!DateTime.TryParse(strDate, null, System.Globalization.DateTimeStyles.AdjustToUniversal, out myDate))
			{
				myDate = DateTime.UtcNow;
			}

			return myDate;
		}

		/// <summary>
		/// Convert string to local datetime
		/// </summary>
		/// <param name="strDate"></param>
		private DateTime ConvertToLocal(string strDate)
		{
			var myDate = DateTime.UtcNow;
			// Unparsable input falls back to the current local time.
			if (!DateTime.TryParse(strDate, null, System.Globalization.DateTimeStyles.AssumeLocal, out myDate))
			{
				myDate = DateTime.Now;
			}

			return myDate;
		}
		#endregion

		#region Create login items
		/// <summary>
		/// Get RENVATECLoginKindRecords by machine
		/// </summary>
		/// <param name="machineUID"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		private List<RENVATECLoginKindRecord> GetRENVATECLoginKindRecords(string machineUID, DateTime startDate, DateTime endDate)
		{
			var loginRecords = new List<RENVATECLoginKindRecord>();
			var objs = RENVATECGetMachineUsingReportData("RENVATECLoginKindRecord", machineUID, startDate, endDate);
			if (objs == null || objs.Count == 0)
			{
				return loginRecords;
			}
			// Only the first returned object is used, and it must be a machine; otherwise the list
			// is empty.
			var obj = objs[0];
			if (obj.IObject.ClassDefinitionUID != "RENVATECMachine")
			{
				return loginRecords;
			}

			return GetRENVATECLoginKindRecords(obj, startDate, endDate);
		}

		/// <summary>
		/// Set RENVATECLoginKindRecords for machines
		/// </summary>
		/// <param name="machines"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		/// <param name="isClearLoginRecords">Need clear LoginRecords ?</param>
		private void SetMachinesLoginKindRecords(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate, bool isClearLoginRecords = true)
		{
			var objs = RENVATECGetMachinesUsingReportData("RENVATECLoginKindRecord", machines, startDate, endDate);
			if (objs == null)
			{
				return;
			}
			foreach (SPF.Client.Schema.Model.StructuredObject obj in objs)
			{
				// Get loginOnEvents
				var machine = new RENVATECMachine(obj.IObject);
				var selMachine = machines.FirstOrDefault(p => p.UID == machine.UID);
				if (selMachine == null)
				{
					continue;
				}

				if (isClearLoginRecords)
				{
					// With isClearLoginRecords false, records from an earlier call are kept and
					// this call's records are added after them.
					selMachine.RENVATECLoginKindRecords.Clear();
				}

				// Get login record
				var loginRecords = selMachine.RENVATECLoginKindRecords as List<RENVATECLoginKindRecord>;
				if (loginRecords != null)
				{
					loginRecords.AddRange(GetRENVATECLoginKindRecords(obj, startDate, endDate));
				}

				// Get Machine's utilizations
				selMachine.CopyProperties(machine);
				// Utilizations are emptied after CopyProperties, so a machine only has
				// utilizations if SetRENVATECUtilizations runs afterwards.
				selMachine.RENVATECUtilizations.Clear();
			}
		}

		/// <summary>
		/// Set RENVATECLoginKindRecords for users
		/// </summary>
		/// <param name="users"></param>
		/// <param name="startDate"></param>
		/// <param name="endDate"></param>
		/// <param name="isClearLoginRecords">Need clear LoginRecords ?</param>
		private void SetUsersLoginKindRecords(List<RENVATECUser> users, DateTime startDate, DateTime endDate, bool isClearLoginRecords = true)
		{
			var objs = RENVATECGetUsersReportData(users, startDate, endDate);
			if (objs == null)
			{
				return;
			}
			foreach (SPF.Client.Schema.Model.StructuredObject obj in objs)
			{
				// Get loginOnEvents
				var user = GetUserByObject(obj.IObject);
				var selUser = users.FirstOrDefault(p => p.UID == user.UID);
				if (selUser == null)
				{
					continue;
				}

				if (isClearLoginRecords)
				{
					selUser.RENVATECLoginKindRecords.Clear();
				}

				// Get login record
				var loginRecords = selUser.RENVATECLoginKindRecords as List<RENVATECLoginKindRecord>;
				if (loginRecords != null)
				{
					loginRecords.AddRange(GetRENVATECLoginKindRecords(obj, startDate, endDate));
				}
			}
		}
		#endregion
	}
}
