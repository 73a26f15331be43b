/*
 * Validates a licence request sent to the page and answers with a generated file attachment.
 * Page_Init runs on page init and drops repeats of the same path and query seen within three
 * seconds, using a list held as an application global that all requests share. It then parses and
 * decrypts the request through the nested QueryString class and checks the required fields, the
 * scheme and the licence key in that order. Each check runs only while no earlier error has been
 * found. The outcome is written into parameters for GenerateAPR, logged, recorded in the scheme
 * history and sent back as the response.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using HelpersAutoprov;
using AutoprovConsts;

public class yoda : System.Web.UI.Page {

    private const int _defaultLCID = 1033;
    /// <summary>
    /// Declared here but not referenced by any code in this class.
    /// </summary>
    public enum errorMessage
    {
        invalidLicence,
        dbNotAccessible
    }
    /// <summary>
    /// Collects log lines for one failed request, which WriteLogs then passes on in one call.
    /// </summary>
    private ArrayList pArrLog;
    public yoda() {
        this.Init += new System.EventHandler(this.Page_Init);
        this.pArrLog = new ArrayList();
    }

    protected void Page_Init(object sender, System.EventArgs e) {
        // Added before the duplicate check, so a response cut short as a repeat still carries this
        // header.
        this.Response.Headers.Add("melvarex_provisioning", "valid");
        try
        {
            var incomingRequests = (List<AutoprovLibs.v2.Structures.Application.HttpIncomingRequest>)HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_HTTPIncomingRequests_Page");
            // Converts ticks to whole seconds, so the windows below are counted in seconds.
            var timestamp = (long)Math.Round(DateAndTime.Now.Ticks / (double)TimeSpan.TicksPerSecond);
            // Prunes entries older than a minute so the shared list stays small.
            incomingRequests.RemoveAll(x => x.timestamp < timestamp - 60);
            var pathAndQuery = this.Request.Path + this.Request.Url.Query;
            // A repeat is the same path and query within the last three seconds. Example: first
            // seen at 1000, seen again at 1002; since 1000 > 999 the entry is found and the
            // request stops. At 1003 the test 1000 > 1000 fails, so the request proceeds and is
            // recorded.
            var item = incomingRequests.Find(x => x.pathAndQuery == pathAndQuery && x.timestamp > timestamp - 3);
            if (item == null)
            {
                incomingRequests.Add(new AutoprovLibs.v2.Structures.Application.HttpIncomingRequest { timestamp = timestamp, pathAndQuery = pathAndQuery });
            } else
            {
                return;
            }
        } catch (Exception ex1)
        {
            // Writes each message down the inner-exception chain to the response, then carries on
            // with validation.
            for (Exception ex = ex1; ex != null; ex = ex.InnerException)
            {
                this.Response.Write("<br><br>" + ex.Message);
            }
        }
        // Passed by reference to GenerateAPR as its err argument.
        string licenseKey = "";
        HelpersAutoprov.Enums.ResponseValidateStatus validateStatus = HelpersAutoprov.Enums.ResponseValidateStatus.Valid;
        AutoprovConsts.ErrorTypes curError = AutoprovConsts.ErrorTypes.General;
        HelpersAutoprov.Enums.RegUnregReason regUnregReason = HelpersAutoprov.Enums.RegUnregReason.Unknown;
        string licenseKeyCUSTOMER = "";
        // The year 1899 serves as "no date"; later code only uses the date when its year is above
        // 1899.
        DateTime licenseDate = new DateTime(1899, 12, 31);
        QueryString QS = new QueryString();
        // Only the first missing field is reported, checked in the order scheme, LICID, licence
        // key.
        if (QS.SchemeGUID == "")
        {
            curError = ErrorTypes.Mandatory_TagStr;
            regUnregReason = Enums.RegUnregReason.QS_SchemeGUID_Not_Sent;
        } else if (QS.LICID == "")
        {
            curError = ErrorTypes.Mandatory_LICID;
            regUnregReason = Enums.RegUnregReason.QS_LICID_Not_Sent;
        } else if (QS.LicenseKey == "")
        {
            curError = ErrorTypes.Mandatory_AID;
            regUnregReason = Enums.RegUnregReason.QS_LicenseKey_Not_Sent;
        }
        string schemeDescription = "";
        // curError still being General means no earlier check has failed, and the same test gates
        // the key lookup below.
        if (curError == AutoprovConsts.ErrorTypes.General)
        {
            //LOAD SCHEME
            var theScheme = new AutoprovLibs.v2.Structures.DB.Scheme(Queries2.XWCG.getScheme(QS.SchemeGUID));
            schemeDescription = theScheme.Description;
            // An empty GUID on the loaded scheme means no scheme matched the request.
            if (theScheme.GUID == "")
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.TAGSTR_Invalid;
                regUnregReason = Enums.RegUnregReason.Invalid_QS_SchemeGUID;
            } else if (theScheme.validUntil.Year > 1899 && theScheme.validUntil.CompareTo(DateAndTime.Today) < 0)
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.TAGSTR_TimeOut;
                regUnregReason = Enums.RegUnregReason.Scheme_Timeout;
            }
        }
        if (curError == AutoprovConsts.ErrorTypes.General)
        {
            //load key;
            var TableLicenseKeys = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicenseKeys);
            var TableManufacturers = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Manufacturers);
            var TableLicenseBatches = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicenseBatches);
            var licenseKeys = new AutoprovLibs.v1.KeysLicense(0, "YOUR_REGISTRATION_KEY", TableLicenseKeys, TableManufacturers, TableLicenseBatches);
            var licenseKeyPars = new AutoprovLibs.v1.KeysLicense.Autoprovisioning();
            var jkKey = licenseKeyPars.GetJugglerKey(QS.LicenseKey, QS.SchemeGUID, "");
            licenseKeyCUSTOMER = jkKey.LicenseKey;
            // The tests run from most basic to most specific, and the first one that fails sets
            // the error.
            if (jkKey.LicenseKey == "")
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.AID_NotFound;
                regUnregReason = Enums.RegUnregReason.Invalid_QS_LICID_CUSTOMER;
            } else if (jkKey.SchemeGUID != QS.SchemeGUID)
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.AID_InvalidForThisTAGSTR;
                regUnregReason = Enums.RegUnregReason.Phone_NotDefinedForThisScheme;
            } else if (!jkKey.IsActive)
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.AID_Inactive;
                regUnregReason = Enums.RegUnregReason.Phone_IsInactive;
            } else if (jkKey.PhoneIDs.Count == 0)
            {
                validateStatus = Enums.ResponseValidateStatus.Invalid;
                curError = ErrorTypes.LICID_NotFound;
                regUnregReason = Enums.RegUnregReason.Phone_NoLICID;
            } else
            {
                // jkKey is passed by reference, so GetPhoneStatus can change it before LicenseDate
                // is read below. Only Foundfine yields a valid status; any status not listed falls
                // to "LICID not found".
                switch (HelpersAutoprov.LICID.GetPhoneStatus(ref jkKey, QS.LICID, QS.LICID_Left, QS.PreviousLicID, true))
                {
                    case Enums.PhoneStatus.Foundfine:
                        licenseDate = jkKey.LicenseDate;
                        validateStatus = Enums.ResponseValidateStatus.Valid;
                        break;
                    case Enums.PhoneStatus.LICIDExchanged:
                        validateStatus = Enums.ResponseValidateStatus.Invalid;
                        curError = ErrorTypes.LICID_Exchanged;
                        regUnregReason = Enums.RegUnregReason.LICIDExchange;
                        break;
                    case Enums.PhoneStatus.DifferentLicid:
                        validateStatus = Enums.ResponseValidateStatus.Invalid;
                        curError = ErrorTypes.AID_Invalid;
                        regUnregReason = Enums.RegUnregReason.LICID_Different;
                        break;
                    default:
                        validateStatus = Enums.ResponseValidateStatus.Invalid;
                        curError = ErrorTypes.LICID_NotFound;
                        regUnregReason = Enums.RegUnregReason.Phone_NoLICID;
                        break;
                }
            }
        }
        var aprPars = new List<PhoneParams.AprParam>();
        // This one scheme also gets the licence creation date, and only when a date was set above.
        if (QS.SchemeGUID == "b45c9d00c8b7478083eb4c58fb73e6bf")
        {
            aprPars.Add(new PhoneParams.AprParam("\\Response\\Validation\\ComputerID", QS.LICID));
            // The status is written as its integer value, not its name.
            aprPars.Add(new PhoneParams.AprParam("\\Response\\Validation\\ValidateStatus", ((int)validateStatus).ToString()));
            if (licenseDate.Year > 1899)
            {
                aprPars.Add(new PhoneParams.AprParam("\\License\\CreatedAt", Strings.Format(licenseDate, "yyyy-MM-ddTHH-mm-ss")));
            }
        } else
        {
            aprPars.Add(new PhoneParams.AprParam("\\Response\\Validation\\ComputerID", QS.LICID));
            aprPars.Add(new PhoneParams.AprParam("\\Response\\Validation\\ValidateStatus", ((int)validateStatus).ToString()));
        }
        // Logs only when a customer key was resolved and the reason's numeric value is above zero.
        // Both sides are always evaluated because & is used rather than &&.
        if (licenseKeyCUSTOMER != "" & ((int)regUnregReason > 0))
        {
            Queries2.NinjaLicensing.AddLicenseLog(licenseKeyCUSTOMER, QS.LICID, QS.VersionID, Enums.PhoneStatus.LICIDExchanged, regUnregReason);
            if (AutoprovLibs.v2.Config.GetConfig(false, 0).LogLicenseValidation)
            {
                HelpersAutoprov.Log.LicenseValidation(QS.LICID, QS.LicenseKey, QS.SchemeGUID, regUnregReason);
            }
        }
        //HIGHLIGHT RESULT:
        if ((int)curError > 0)
        {
            var strLOG = new StringBuilder();
            strLOG.AppendLine("");
            strLOG.AppendLine("yoda.aspx.vb > Page_Init() >>> FORCE-DEMO");
            strLOG.AppendLine(Request.Url.ToString());
            strLOG.AppendLine("\tError:\t" + Enum.GetName(typeof(ErrorTypes), curError));
            strLOG.AppendLine("\tLicenseKey:\t" + QS.LicenseKey);
            strLOG.AppendLine("\tLICID:\t" + QS.LICID);
            strLOG.AppendLine("\tScheme:\t" + QS.SchemeGUID + "\t" + schemeDescription);
            HelpersAutoprov.Log.LicenseCheckYoda(strLOG.ToString());
        }
        string aprParams = PhoneParams.SerializeAprParams(aprPars);
        // The response file is built from the serialized parameters whether validation passed or
        // failed.
        var apr = GenerateAPR(ref licenseKey, QS, aprParams);
        // save this license validation result into scheme history
        if (QS.SchemeGUID != "")
        {
            Queries2.NinjaLicensing.UpdateSoftwareVersion(QS.LicenseKey, QS.LICID, QS.VersionID, QS.LocalIP, QS.WindowsUser);
            Queries2.XWCG.addLog(QS.SchemeGUID, "", QS.LICID, QS.LangCode.ToString(), QS.LicenseKey, QS.VersionID, QS.WindowsUser, QS.LocalIP, "", QS.User, "", "", "", "", curError, aprParams);
        }
        //LOG
        if ((int)curError > 0)
        {
            // Failures while logging are caught so the response below is still sent.
            try
            {
                this.pArrLog.Add(Request.Url.ToString());
                this.pArrLog.Add(string.Format("{0}Error type{0}{1}", "\t", Enum.GetName(typeof(ErrorTypes), curError)));
                this.pArrLog.Add(string.Format("{0}Unreg reason{0}{1}", "\t", Enum.GetName(typeof(Enums.RegUnregReason), regUnregReason)));
                this.pArrLog.Add(string.Format("{0}QS.SchemeGUID{0}{1}", "\t", QS.SchemeGUID));
                this.pArrLog.Add(string.Format("{0}QS.LicenseKey{0}{1}", "\t", QS.LicenseKey));
                this.pArrLog.Add(string.Format("{0}QS.LICID{0}{1}", "\t", QS.LICID));
                this.pArrLog.Add(string.Format("{0}QS.PreviousLicID{0}{1}", "\t", QS.PreviousLicID));
                this.pArrLog.Add(string.Format("{0}QS.LICID_Left{0}{1}", "\t", QS.LICID_Left));
                this.pArrLog.Add(string.Format("{0}licenseKey{0}{1}", "\t", licenseKeyCUSTOMER));
                this.WriteLogs();
            } catch (Exception ex)
            {
                // Joins the messages of the exception chain, one per line, then appends them to a
                // log file named by the current day.
                Exception exc = ex;
                string message = "";
                while (exc != null)
                {
                    message = (message + exc.Message);
                    message = (message + Environment.NewLine);
                    exc = exc.InnerException;
                }

                string path = string.Format("C:\\NinjaAutoprovAppData\\logs\\Licensing\\yoda_{0:yyyy-MM-dd}.log", DateAndTime.Now);
                HelpersObnorelPublic.Log.WriteLine(path, "yoda.aspx", message);
            }
        }
        //COMPOSE RESPONSE
        HelpersObnorelPublic.HTTP.ResponseBYTE(apr, "yoda.apr", HelpersObnorelPublic.HTTP.ResponseType.Attachment, null, false);
    }

    /// <summary>
    /// Builds an HTML table of the parsed request values, one row per field.
    /// </summary>
    private string DisplayQS(QueryString QS) {
        var result = new StringBuilder();
        var Row = "<tr><td>{0}</td><td>{1}</td></tr>";
        result.Append("<table border='1'>");
        result.AppendFormat(Row, "Param name", "Value");
        result.AppendFormat(Row, "salt", QS.SaltKey);
        result.AppendFormat(Row, "aid", QS.LicenseKey);
        result.AppendFormat(Row, "licid", QS.LICID);
        result.AppendFormat(Row, "lcid", QS.LangCode);
        result.AppendFormat(Row, "tagstr",QS.SchemeGUID);
        result.AppendFormat(Row, "vid", QS.VersionID);
        result.AppendFormat(Row, "winusr", QS.WindowsUser);
        result.AppendFormat(Row, "localip", QS.LocalIP);
        result.AppendFormat(Row, "user", QS.User);
        result.Append("</table>");
        return result.ToString();
    }

    /// <summary>
    /// Uses a fixed template file on disk. The salt is passed through only when the client sent one
    /// as sessionid; otherwise an empty salt is used.
    /// </summary>
    private byte[] GenerateAPR(ref string err, QueryString QS, string aprParams) {
        int i = 0;
        var deviceTemplatePath = "c:\\xwcg\\Validation_template.apr";
        var saltKey = QS.SetSaltKeyInResponse ? QS.SaltKey : "";
        var result = HelpersNinjaTools.GenerateKeyBuffer(ref err, ref i, deviceTemplatePath, aprParams, saltKey);
        return result;
    }

    /// <summary>
    /// Hands the whole accumulated log list to the logger in one call.
    /// </summary>
    private void WriteLogs() {
        HelpersAutoprov.Log.Yoda(this.pArrLog);
    }

    /// <summary>
    /// Reads the request's encrypted "str" value and turns it into named fields, each empty when it
    /// is absent.
    /// </summary>
    private class QueryString {

        public bool SetSaltKeyInResponse;
        public string SaltKey;
        public int LangCode;
        public string LICID;
        public string LICID_Left;
        public string PreviousLicID;
        public string LicenseKey;
        public string SchemeGUID;
        public string VersionID;
        public string WindowsUser;
        public string LocalIP;
        public string User;
        private string[] strParams;

        /// <summary>
        /// Each name must equal a key in the decrypted text, after that key is lowercased.
        /// </summary>
        private enum qsParamName {
            aid = 0,
            licid = 1,
            prevlicid = 2,
            lcid = 3,
            tagstr = 4,
            vid = 5,
            winuser = 6,
            localip = 7,
            user = 8
        }

        /// <summary>
        /// Scans every ";"-separated part of the decrypted text, and the last matching part wins.
        /// The value is the text between the first and second "=", so "vid=1=2" yields "1". A part
        /// with nothing after its "=" yields an empty string.
        /// </summary>
        private string GetQsParamValue( qsParamName qsParam) {
            var qsValue = "";
            string[] strParamSplit;
            foreach (var strPar in strParams)
            {
                if (!string.IsNullOrEmpty(strPar) && strPar.IndexOf("=") > -1)
                {
                    strParamSplit = strPar.Split('=');
                    if (strParamSplit.Length > 1)
                    {
                        if (strParamSplit[0].ToLower() == Enum.GetName(typeof(qsParamName), qsParam))
                        {
                            qsValue = strParamSplit[1];
                        }
                    }
                }
            }
            return qsValue;
        }

        public QueryString() {
            // The application's licence info supplies the salt when the request has no sessionid.
            var licInfo = (XLicense.Lic)HttpContext.Current.Application["AppVarName_License"];
            var req = HttpContext.Current.Request;
            var saltKey = req.QueryString["sessionid"];
            if (!string.IsNullOrEmpty(saltKey))
            {
                this.SetSaltKeyInResponse = true;
                this.SaltKey = saltKey;
            } else
            {
                this.SaltKey = licInfo.saltKey;
            }
            var strParams = req.QueryString["str"];
            // UrlDecode turns "+" into spaces, so the replace puts them back before decryption.
            strParams = HttpUtility.UrlDecode(strParams, Encoding.UTF8);
            strParams = Strings.Replace(strParams, " ", "+", 1, -1, Constants.vbBinaryCompare);
            strParams = HelpersNinjaTools.DecryptString(strParams, this.SaltKey);
            this.strParams = Strings.Split(strParams, ";");
            int tmpLangCode;
            // A missing or non-numeric lcid falls back to 1033.
            if (!int.TryParse(GetQsParamValue(qsParamName.lcid), out tmpLangCode))
            {
                tmpLangCode = _defaultLCID;
            }
            this.LangCode = tmpLangCode;
            this.LICID = GetQsParamValue(qsParamName.licid);
            this.PreviousLicID = GetQsParamValue(qsParamName.prevlicid);
            this.LicenseKey = GetQsParamValue(qsParamName.aid);
            this.VersionID = GetQsParamValue(qsParamName.vid);
            this.SchemeGUID = GetQsParamValue(qsParamName.tagstr);
            this.WindowsUser = GetQsParamValue(qsParamName.winuser);
            this.LocalIP = GetQsParamValue(qsParamName.localip);
            this.User = GetQsParamValue(qsParamName.user);
            // restrict the length of these params
            if (this.VersionID != "" && this.VersionID.Length > 20)
            {
                this.VersionID = this.VersionID.Substring(0, 20);
            }
            if (this.LocalIP != "" && this.LocalIP.Length > 20)
            {
                this.LocalIP = this.LocalIP.Substring(0, 20);
            }
            if (this.WindowsUser != "" && this.WindowsUser.Length > 40)
            {
                this.WindowsUser = this.WindowsUser.Substring(0, 40);
            }
            // Runs last, after LICID is read; it may rewrite LICID and fills LICID_Left, which has
            // no key of its own in the text.
            HelpersAutoprov.LICID.ParseLICID(ref this.LICID, ref this.LICID_Left);
        }
    }
}
