namespace RENVATEC.Data
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using RENVATEC.Data.Models;
    using SPF.Client.Schema.Interface;

    /// <summary>
    /// RENVATEC User class.
    /// </summary>
    public class RENVATECUser : RENVATECModel
    {
        /// <summary>
        /// Gets or sets SPF Login Name.
        /// </summary>
        public string SPFLoginName { get; set; }

        /// <summary>
        /// Gets or sets SPF Password.
        /// </summary>
        public string SPFPassword { get; set; }

        /// <summary>
        /// Gets or sets SPF Email Address.
        /// </summary>
        public string SPFEmailAddress { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether RENVATEC User Factory Restriction.
        /// </summary>
        public bool RENVATECUserFactoryRestriction { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the RENVATEC User is locked.
        /// </summary>
        public bool RENVATECUserIsLocked { get; set; }

        /// <summary>
        /// Gets or sets RENVATEC User Color Theme.
        /// </summary>
        public string RENVATECUserColorTheme { get; set; }

        /// <summary>
        /// Gets or sets RENVATEC User Entry Page.
        /// </summary>
        public string RENVATECUserLoginViewPage { get; set; }

        /// <summary>
        /// Gets or sets last time where the user change his password.
        /// </summary>
        public DateTime SPFLastPasswordUpdate { get; set; }

        /// <summary>
        /// Gets or sets how many days until the user will required to change his password.
        /// A value of zero or less means that the user doesn't need to change the password.
        /// </summary>
        public int SPFDaysBetweenPasswordChange { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether gets or sets the indication that the password should be change in next login.
        /// </summary>
        public bool RENVATECUserPasswordChangeNextLogin { get; set; }

        /// <summary>
        /// Gets or sets RENVATECUserFactoryRels.
        /// </summary>
        public virtual IList<RENVATECUserFactoryRel> RENVATECUserFactoryRels { get; set; }

        /// <summary>
        /// Gets or sets the login kind records of the user.
        /// </summary>
        public virtual IList<RENVATECLoginKindRecord> RENVATECLoginKindRecords { get; set; }

        /// <summary>
        /// Gets or sets the execute records of the user.
        /// </summary>
        public virtual IList<RENVATECExecuteRecord> RENVATECExecuteRecords { get; set; }

        /// <summary>
        /// Gets or sets the utilizations of the user.
        /// </summary>
        public virtual IList<RENVATECUserUtilization> RENVATECUserUtilizations { get; set; }

        /// <summary>
        /// Gets or sets the roles of the user.
        /// </summary>
        public virtual IList<RENVATECRole> RENVATECRoles { get; set; }

        /// <summary>
        /// Gets or sets user picture file.
        /// </summary>
        public string RENVATECUserPictureFile { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether RENVATEC Picture File is changed.
        /// </summary>
        public bool RENVATECFilePictureChanged { get; set; }

        /// <summary>
        /// Gets RENVATECFilePictureURL.
        /// </summary>
        public string RENVATECFilePictureURL
        {
            get
            {
                // The base URL is recomputed from the current picture file on every read, so a
                // changed RENVATECUserPictureFile shows up at once without any refresh step.
                return this.CreatePictureFileURL();
            }
        }

        /// <summary>
        /// Gets or sets the CAD Setting that related to this user.
        /// </summary>
        public CadUISettings CadSettings { get; set; }

        /// <summary>
        /// Gets a value indicating whether gets the indication that the user password should be change.
        /// </summary>
        public bool IsPasswordShouldChange
        {
            get
            {
                // If the user indicated that his password change in the next login.
                if (this.RENVATECUserPasswordChangeNextLogin)
                {
                    // The next-login flag wins over the day rule, so it forces a change even when
                    // SPFDaysBetweenPasswordChange is zero or negative.
                    return true;
                }

                // Check according to the last password update and the days between password change.
                if (this.SPFDaysBetweenPasswordChange > 0)
                {
                    // UtcNow is compared with the stored update time as it stands, so the stored
                    // value must be in UTC for the day count to be right; a local time skews it by
                    // the zone offset.
                    TimeSpan ts = DateTime.UtcNow.Subtract(this.SPFLastPasswordUpdate);
                    // TimeSpan.Days counts whole days only, so with a 90-day rule an update 89
                    // days and 23 hours ago still returns false, while exactly 90 days returns
                    // true.
                    return ts.Days >= this.SPFDaysBetweenPasswordChange;
                }

                // A rule of zero or less never forces a change here, whatever the last update time
                // is.
                return false;
            }
        }

        /// <summary>
        /// Gets a list of factories related to this user.
        /// </summary>
        public IList<RENVATECFactory> RENVATECFactories
        {
            get
            {
                IList<RENVATECFactory> factories = new List<RENVATECFactory>();
                // Builds a new list on every read, so adding to the returned list never changes
                // RENVATECUserFactoryRels; a relation whose Factory is null adds a null entry.
                foreach (RENVATECUserFactoryRel userFactoryRel in this.RENVATECUserFactoryRels)
                {
                    factories.Add(userFactoryRel.Factory);
                }

                return factories;
            }
        }

        /// <summary>
        /// Gets or sets the login time.
        /// </summary>
        public DateTime LoginTime { get; set; }

        /// <summary>
        /// Gets or sets the permissions of the user.
        /// </summary>
        public IList<PermissionType> Permissions { get; set; }

        /// <summary>
        /// Gets a value indicating whether the user can create factories.
        /// </summary>
        /// <value> A boolean value whether the user can create factories. </value>
        public bool CanFactoryCreate { get { return this.Permissions.Contains(PermissionType.FactoryCreate); } }

        /// <summary>
        /// Gets a value indicating whether the user can delete factories.
        /// </summary>
        /// <value> A boolean value whether the user can delete factories. </value>
        public bool CanFactoryDelete { get { return this.Permissions.Contains(PermissionType.FactoryDelete); } }

        /// <summary>
        /// Gets a value indicating whether the user can update factories.
        /// </summary>
        /// <value> A boolean value whether the user can update factories. </value>
        public bool CanFactoryUpdate { get { return this.Permissions.Contains(PermissionType.FactoryUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can view factories.
        /// </summary>
        /// <value> A boolean value whether the user can view factories. </value>
        public bool CanFactoryView { get { return this.Permissions.Contains(PermissionType.FactoryView); } }

        /// <summary>
        /// Gets a value indicating whether the user can create sub factories.
        /// </summary>
        /// <value> A boolean value whether the user can create sub factories. </value>
        public bool CanSubFactoryCreate { get { return this.Permissions.Contains(PermissionType.SubFactoryCreate); } }

        /// <summary>
        /// Gets a value indicating whether the user can create machines.
        /// </summary>
        /// <value> A boolean value whether the user can create machines. </value>
        public bool CanMachineCreate { get { return this.Permissions.Contains(PermissionType.MachineCreate); } }

        /// <summary>
        /// Gets a value indicating whether the user can delete machines.
        /// </summary>
        /// <value> A boolean value whether the user can delete machines. </value>
        public bool CanMachineDelete { get { return this.Permissions.Contains(PermissionType.MachineDelete); } }

        /// <summary>
        /// Gets a value indicating whether the user can update machines.
        /// </summary>
        /// <value> A boolean value whether the user can update machines. </value>
        public bool CanMachineUpdate { get { return this.Permissions.Contains(PermissionType.MachineUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can view machines.
        /// </summary>
        /// <value> A boolean value whether the user can view machines. </value>
        public bool CanMachineView { get { return this.Permissions.Contains(PermissionType.MachineView); } }

        /// <summary>
        /// Gets a value indicating whether the user can create users.
        /// </summary>
        /// <value> A boolean value whether the user can create users. </value>
        public bool CanUserCreate { get { return this.Permissions.Contains(PermissionType.UserCreate); } }

        /// <summary>
        /// Gets a value indicating whether the user can delete users.
        /// </summary>
        /// <value> A boolean value whether the user can delete users. </value>
        public bool CanUserDelete { get { return this.Permissions.Contains(PermissionType.UserDelete); } }

        /// <summary>
        /// Gets a value indicating whether the user can update users.
        /// </summary>
        /// <value> A boolean value whether the user can update users. </value>
        public bool CanUserUpdate { get { return this.Permissions.Contains(PermissionType.UserUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can view users.
        /// </summary>
        /// <value> A boolean value whether the user can view users. </value>
        public bool CanUserView { get { return this.Permissions.Contains(PermissionType.UserView); } }

        /// <summary>
        /// Gets a value indicating whether the user can attach workflows.
        /// </summary>
        /// <value> A boolean value whether the user can attach workflows. </value>
        public bool CanWorkflowAttach { get { return this.Permissions.Contains(PermissionType.WorkflowAttach); } }

        /// <summary>
        /// Gets a value indicating whether the user can delete workflows.
        /// </summary>
        /// <value> A boolean value whether the user can delete workflows. </value>
        public bool CanWorkflowDelete { get { return this.Permissions.Contains(PermissionType.WorkflowDelete); } }

        /// <summary>
        /// Gets a value indicating whether the user can update workflows.
        /// </summary>
        /// <value> A boolean value whether the user can update workflows. </value>
        public bool CanWorkflowUpdate { get { return this.Permissions.Contains(PermissionType.WorkflowUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can report statuses on workflows.
        /// </summary>
        /// <value> A boolean value whether the user can report statuses on workflows. </value>
        public bool CanWorkflowReportStatus { get { return this.Permissions.Contains(PermissionType.WorkflowReportStatus); } }

        /// <summary>
        /// Gets a value indicating whether the user can claim workflows.
        /// </summary>
        /// <value> A boolean value whether the user can claim workflows. </value>
        public bool CanWorkflowClaim { get { return this.Permissions.Contains(PermissionType.WorkflowClaim); } }

        /// <summary>
        /// Gets a value indicating whether the user can reassign workflows.
        /// </summary>
        /// <value> A boolean value whether the user can reassign workflows. </value>
        public bool CanWorkflowReassign { get { return this.Permissions.Contains(PermissionType.WorkflowReassign); } }

        /// <summary>
        /// Gets a value indicating whether the user can reject workflows.
        /// </summary>
        /// <value> A boolean value whether the user can reject workflows. </value>
        public bool CanWorkflowReject { get { return this.Permissions.Contains(PermissionType.WorkflowReject); } }

        /// <summary>
        /// Gets a value indicating whether the user can sign off on workflows.
        /// </summary>
        /// <value> A boolean value whether the user can sign off on workflows. </value>
        public bool CanWorkflowSignOff { get { return this.Permissions.Contains(PermissionType.WorkflowSignOff); } }

        /// <summary>
        /// Gets a value indicating whether the user can view workflows.
        /// </summary>
        /// <value> A boolean value whether the user can view workflows. </value>
        public bool CanWorkflowView { get { return this.Permissions.Contains(PermissionType.WorkflowView); } }

        /// <summary>
        /// Gets a value indicating whether the user can view products.
        /// </summary>
        /// <value> A boolean value whether the user can view products. </value>
        public bool CanProductView { get { return this.Permissions.Contains(PermissionType.ProductView); } }

        /// <summary>
        /// Gets a value indicating whether the user can view pulses.
        /// </summary>
        /// <value> A boolean value whether the user can view pulses. </value>
        public bool CanPulseView { get { return this.Permissions.Contains(PermissionType.PulseView); } }

        /// <summary>
        /// Gets a value indicating whether the user can update pulses.
        /// </summary>
        /// <value> A boolean value whether the user can update pulses. </value>
        public bool CanPulseUpdate { get { return this.Permissions.Contains(PermissionType.PulseUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can update settings.
        /// </summary>
        /// <value> A boolean value whether the user can update settings. </value>
        public bool CanSettingsUpdate { get { return this.Permissions.Contains(PermissionType.SettingsUpdate); } }

        /// <summary>
        /// Gets a value indicating whether the user can view activity logs.
        /// </summary>
        /// <value> A boolean value whether the user can view activity logs. </value>
        public bool CanActivityLogView { get { return this.Permissions.Contains(PermissionType.ActivityLogView); } }

        /// <summary>
        /// Gets a value indicating whether the user can view SQStats.
        /// </summary>
        /// <value> A boolean value whether the user can view SQStats. </value>
        public bool CanSQStatView { get { return this.Permissions.Contains(PermissionType.SQStatView); } }

        /// <summary>
        /// Gets a value indicating whether the user can create reports.
        /// </summary>
        /// <value> A boolean value whether the user can create reports. </value>
        public bool CanReportCreate { get { return this.Permissions.Contains(PermissionType.ReportCreate); } }

        /// <summary>
        /// Gets a value indicating whether the user can print reports.
        /// </summary>
        /// <value> A boolean value whether the user can print reports. </value>
        public bool CanReportPrint { get { return this.Permissions.Contains(PermissionType.ReportPrint); } }

        /// <summary>
        /// Gets a value indicating whether the user can view reports.
        /// </summary>
        /// <value> A boolean value whether the user can view reports. </value>
        public bool CanReportView { get { return this.Permissions.Contains(PermissionType.ReportView); } }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUser" /> class.
        /// </summary>
        public RENVATECUser()
        {
            // Every constructor calls Initialize, so the collections and Permissions start as
            // empty lists and the Can... checks read false rather than failing on null.
            this.Initialize();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUser" /> class.
        /// </summary>
        /// <param name="strUID"> The SPCore UID of this particular user. </param>
        public RENVATECUser(string strUID)
            : base(strUID)
        {
            // Initialize runs after the base constructor, so any lists the base set up through
            // this UID are replaced with empty ones.
            this.Initialize();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUser" /> class.
        /// </summary>
        /// <param name="obj"> An SPCore Object associated with this RENVATEC User. </param>
        public RENVATECUser(IObject obj)
            : base(obj)
        {
            // Initialize runs after base(obj); if the base copies data there, the lists are still
            // reset to empty afterwards, while scalar values stay.
            this.Initialize();
        }

        /// <summary>
        /// Copy the object values.
        /// </summary>
        /// <param name="obj">The object with data to copy.</param>
        public override void CopyFrom(IObject obj)
        {
            // Missing properties leave the current value in place for most fields, so a reused
            // instance keeps old values where the source has none.
            object val;
            val = this.GetPropertyValue(obj, "ISPFLoginUser", "SPFLoginName", typeof(string));
            if (val != null)
            {
                this.SPFLoginName = (string)val;
            }

            val = this.GetPropertyValue(obj, "ISPFLoginUser", "SPFPassword", typeof(string));
            if (val != null)
            {
                this.SPFPassword = (string)val;
            }

            val = this.GetPropertyValue(obj, "ISPFEmailUser", "SPFEmailAddress", typeof(string));
            if (val != null)
            {
                this.SPFEmailAddress = (string)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserFactoryRestriction", typeof(bool));
            if (val != null)
            {
                this.RENVATECUserFactoryRestriction = (bool)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserPictureFile", typeof(string));
            if (val != null)
            {
                this.RENVATECUserPictureFile = (string)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserIsLocked", typeof(bool));
            if (val != null)
            {
                this.RENVATECUserIsLocked = (bool)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserColorTheme", typeof(string));
            // Theme and entry page differ from the other fields: a missing value becomes an empty
            // string rather than keeping the old value.
            this.RENVATECUserColorTheme = val != null ? (string)val : string.Empty;

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserLoginViewPage", typeof(string));
            this.RENVATECUserLoginViewPage = val != null ? (string)val : string.Empty;

            val = this.GetPropertyValue(obj, "ISPFLoginUser", "SPFLastPasswordUpdate", typeof(DateTime));
            if (val != null)
            {
                this.SPFLastPasswordUpdate = (DateTime)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUser", "RENVATECUserPasswordChangeNextLogin", typeof(bool));
            if (val != null)
            {
                this.RENVATECUserPasswordChangeNextLogin = (bool)val;
            }

            val = this.GetPropertyValue(obj, "ISPFLoginUser", "SPFDaysBetweenPasswordChange", typeof(int));
            if (val != null)
            {
                this.SPFDaysBetweenPasswordChange = (int)val;
            }

            // CadSettings is always replaced with a new instance, and each colour is copied even
            // when null, so a missing CAD option ends up null.
            this.CadSettings = new CadUISettings();

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadBackGroundColor", typeof(string));
            this.CadSettings.CadBackGroundColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadGlobalLightColor", typeof(string));
            this.CadSettings.CadGlobalLightColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadFrontLightColor", typeof(string));
            this.CadSettings.CadFrontLightColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadBackLightColor", typeof(string));
            this.CadSettings.CadBackLightColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadColor", typeof(string));
            this.CadSettings.CadColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadEdgeLineColor", typeof(string));
            this.CadSettings.CadEdgeLineColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadDefaultColor", typeof(string));
            this.CadSettings.CadDefaultColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadHoverColor", typeof(string));
            this.CadSettings.CadHoverColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadSelectedColor", typeof(string));
            this.CadSettings.CadSelectedColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineColor", typeof(string));
            this.CadSettings.CadLeaderLineColor = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineSize", typeof(string));
            this.CadSettings.CadLeaderLineSize = (string)val;

            val = this.GetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineDefaultLength", typeof(string));
            this.CadSettings.CadLeaderLineDefaultLength = (string)val;
        }

        /// <summary>
        /// Copy the base values.
        /// </summary>
        /// <param name="obj">The object to copy to.</param>
        /// <returns>Return true if the object is updated.</returns>
        public override bool CopyTo(IObject obj)
        {
            // The base result is taken first so that its change flag is merged with every property
            // write below.
            var ret = base.CopyTo(obj);

            // Each interface is added only when absent, so calling CopyTo again never adds a
            // duplicate entry.
            if (!obj.Interfaces.Contains("ISPFLoginUser"))
            {
                obj.Interfaces.Add("ISPFLoginUser");
            }

            if (!obj.Interfaces.Contains("ISPFEmailUser"))
            {
                obj.Interfaces.Add("ISPFEmailUser");
            }

            if (!obj.Interfaces.Contains("IMMSUser"))
            {
                obj.Interfaces.Add("IMMSUser");
            }

            if (!obj.Interfaces.Contains("IMMSUserCadOption"))
            {
                obj.Interfaces.Add("IMMSUserCadOption");
            }

            // The non-short-circuit | makes every SetPropertyValue run; with || the writes after
            // the first true would be skipped. CadSettings must not be null here.
            return
            ret |
             this.SetPropertyValue(obj, "ISPFLoginUser", "SPFLoginName", typeof(string), this.SPFLoginName) |
             this.SetPropertyValue(obj, "ISPFLoginUser", "SPFPassword", typeof(string), this.SPFPassword) |
             this.SetPropertyValue(obj, "ISPFEmailUser", "SPFEmailAddress", typeof(string), this.SPFEmailAddress) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserFactoryRestriction", typeof(bool), this.RENVATECUserFactoryRestriction) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserPictureFile", typeof(string), this.RENVATECUserPictureFile) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserIsLocked", typeof(bool), this.RENVATECUserIsLocked) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserColorTheme", typeof(string), this.RENVATECUserColorTheme) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserLoginViewPage", typeof(string), this.RENVATECUserLoginViewPage) |
             this.SetPropertyValue(obj, "ISPFLoginUser", "SPFLastPasswordUpdate", typeof(DateTime), this.SPFLastPasswordUpdate) |
             this.SetPropertyValue(obj, "IMMSUser", "RENVATECUserPasswordChangeNextLogin", typeof(bool), this.RENVATECUserPasswordChangeNextLogin) |
             this.SetPropertyValue(obj, "ISPFLoginUser", "SPFDaysBetweenPasswordChange", typeof(int), this.SPFDaysBetweenPasswordChange) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadBackGroundColor", typeof(string), this.CadSettings.CadBackGroundColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadGlobalLightColor", typeof(string), this.CadSettings.CadGlobalLightColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadFrontLightColor", typeof(string), this.CadSettings.CadFrontLightColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadBackLightColor", typeof(string), this.CadSettings.CadBackLightColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadColor", typeof(string), this.CadSettings.CadColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadEdgeLineColor", typeof(string), this.CadSettings.CadEdgeLineColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadDefaultColor", typeof(string), this.CadSettings.CadDefaultColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadHoverColor", typeof(string), this.CadSettings.CadHoverColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadSelectedColor", typeof(string), this.CadSettings.CadSelectedColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineColor", typeof(string), this.CadSettings.CadLeaderLineColor) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineSize", typeof(string), this.CadSettings.CadLeaderLineSize) |
             this.SetPropertyValue(obj, "IMMSUserCadOption", "RENVATECUserCadLeaderLineDefaultLength", typeof(string), this.CadSettings.CadLeaderLineDefaultLength);
        }

        /// <summary>
        /// Copy the property values from another model.
        /// </summary>
        /// <param name="renvatecModel">The model to copy from.</param>
        public override void CopyProperties(RENVATECModel renvatecModel)
        {
            // Base values are copied even when the model is not an RENVATECUser; only the user fields
            // are skipped in that case.
            base.CopyProperties(renvatecModel);
            var user = renvatecModel as RENVATECUser;
            if (user == null)
            {
                return;
            }

            this.SPFLoginName = user.SPFLoginName;
            this.SPFEmailAddress = user.SPFEmailAddress;
            this.SPFPassword = user.SPFPassword;
            this.RENVATECUserFactoryRestriction = user.RENVATECUserFactoryRestriction;
            this.RENVATECUserPictureFile = user.RENVATECUserPictureFile;
            this.RENVATECUserIsLocked = user.RENVATECUserIsLocked;
            this.RENVATECUserColorTheme = user.RENVATECUserColorTheme;
            this.RENVATECUserLoginViewPage = user.RENVATECUserLoginViewPage;
            this.SPFLastPasswordUpdate = user.SPFLastPasswordUpdate;
            this.RENVATECUserPasswordChangeNextLogin = user.RENVATECUserPasswordChangeNextLogin;
            this.SPFDaysBetweenPasswordChange = user.SPFDaysBetweenPasswordChange;
            // Values are copied into the existing CadSettings object, so both users must already
            // have CadSettings set.
            this.CadSettings.CadBackGroundColor = user.CadSettings.CadBackGroundColor;
            this.CadSettings.CadGlobalLightColor = user.CadSettings.CadGlobalLightColor;
            this.CadSettings.CadFrontLightColor = user.CadSettings.CadFrontLightColor;
            this.CadSettings.CadBackLightColor = user.CadSettings.CadBackLightColor;
            this.CadSettings.CadColor = user.CadSettings.CadColor;
            this.CadSettings.CadEdgeLineColor = user.CadSettings.CadEdgeLineColor;
            this.CadSettings.CadDefaultColor = user.CadSettings.CadDefaultColor;
            this.CadSettings.CadHoverColor = user.CadSettings.CadHoverColor;
            this.CadSettings.CadSelectedColor = user.CadSettings.CadSelectedColor;
            this.CadSettings.CadLeaderLineColor = user.CadSettings.CadLeaderLineColor;
            this.CadSettings.CadLeaderLineSize = user.CadSettings.CadLeaderLineSize;
            this.CadSettings.CadLeaderLineDefaultLength = user.CadSettings.CadLeaderLineDefaultLength;
        }

        /// <summary>
        /// Update after save base values.
        /// </summary>
        /// <param name="obj">The object to copy base values from.</param>
        public override void UpdateAfterSave(IObject obj)
        {
            // Only the password is read back after save, so the value stored by the server
            // replaces the local one.
            base.UpdateAfterSave(obj);
            object val;
            val = this.GetPropertyValue(obj, "ISPFLoginUser", "SPFPassword", typeof(string));
            if (val != null)
            {
                this.SPFPassword = (string)val;
            }
        }

        /// <summary>
        /// Create the picture file URL.
        /// </summary>
        /// <returns>Return the picture file URL.</returns>
        protected override string CreatePictureFileURL()
        {
            var url = base.CreatePictureFileURL();
            // An empty or null picture name falls back to a fixed default image path and ignores
            // the base URL.
            if (string.IsNullOrEmpty(this.RENVATECUserPictureFile))
            {
                url = "Content/images/DefaultImages/DefaultUser_Black.png";
            }
            else
            {
                // The file name is appended directly, so the base URL must already end with
                // whatever separator the path needs.
                url = url + this.RENVATECUserPictureFile;
            }

            return url;
        }

        /// <summary>
        /// Initialize the model.
        /// </summary>
        private void Initialize()
        {
            // Permissions is created here too, so every Can... check on a new user returns false
            // until permissions are loaded.
            this.RENVATECUserFactoryRels = new List<RENVATECUserFactoryRel>();
            this.RENVATECLoginKindRecords = new List<RENVATECLoginKindRecord>();
            this.RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
            this.RENVATECUserUtilizations = new List<RENVATECUserUtilization>();
            this.RENVATECRoles = new List<RENVATECRole>();
            this.Permissions = new List<PermissionType>();
            this.CadSettings = this.CadSettings ?? new CadUISettings();
        }
    }
}
