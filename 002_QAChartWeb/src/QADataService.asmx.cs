/*
 * Exposes web methods, callable over SOAP and from script, that move data into and out of the QA
 * database and draw charts with the QAChart library. The upload methods hand incoming DataSets to
 * clsUpload together with the mDB helper and pass its result back, in some cases as a "true" or
 * "false: (message)" string. The read methods build a clsQADatabase and populate its Users, Parts
 * or Characteristics collections. They write the results with an XmlWriter into a StringBuilder,
 * then parse that text into an XmlDocument for the reply. SPC turns caller XML into chart
 * subgroups, renders a JPEG into the Charts folder and returns that image's URL.
 */
using System;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel;
using MIMENO;
using QAChart;

namespace QAChartWeb
{
    /// <summary>
    /// ScriptService lets script clients call the web methods as well as SOAP clients.
    /// </summary>
    [WebService(Namespace = "http://www.lantelin.com/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    [System.Web.Script.Services.ScriptService]
    public class QAService : System.Web.Services.WebService
    {
        /// <summary>
        /// Curve-fit type code that SPC assigns to the region's analysis options.
        /// </summary>
        private const int NORMALCURVEFIT = 4;
        /// <summary>
        /// SPC uses this one constant both to pick the string table that receives the month labels
        /// and as the x-axis label source, so the two always point at the same table.
        /// </summary>
        private const int XAXISLABELSOURCE = 5;
        private const int DB_ACCESS = 0;
        private const int DB_SQL1 = 1;
        private const int DB_SQL2 = 2;

        /// <summary>
        /// Prefix that GetVersion returns, followed by the error text, when the version cannot be
        /// read.
        /// </summary>
        private const string UTO = "UTO";

        /// <summary>
        /// Database helper created with the service. It is passed to each clsUpload and gives
        /// getCharNames its connection settings.
        /// </summary>
        private clsDBSupport mDB;

        public QAService()
        {
            mDB = new clsDBSupport();
        }

        // ********************************************************
        // ********************************************************
        [WebMethod(Description = "Verifies that the QA Web Service is running and available", EnableSession=false)]
        public string ServiceCheck()
        {
            // Each entry ends with Environment.NewLine, so the caller receives one item per line.
            string strOut = "Web Service Listening" + System.Environment.NewLine;

            strOut = strOut + "SERVER: " + Server.MachineName + System.Environment.NewLine;
            strOut = strOut + "TIME: " + DateTime.Now.ToString() + System.Environment.NewLine;

            // Only the configured database names are read from this object here.
            clsQADatabase api = new clsQADatabase(true);
            strOut = strOut + "MDB: " + api.strAccessDatabase + System.Environment.NewLine;
            strOut = strOut + "SQLServer: " + api.strSQLServer + System.Environment.NewLine;
            strOut = strOut + "SQLDatabase: " + api.strSQLDatabase + System.Environment.NewLine;

            return strOut;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Privileges", EnableSession=false)]
        public bool UploadPrivileges(DataSet ds)
        {
            string strDSName = ds.DataSetName;

            clsUpload objUpload = new clsUpload(mDB);
            // The result of clsUpload is returned unchanged.
            return objUpload.UploadPrivileges(ds);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Privileges", EnableSession=false)]
        public string UploadPrivilegesDebug(string strPrivName)
        {
            clsUpload objUpload = new clsUpload(mDB);
            return objUpload.UploadPrivilegesDebug(strPrivName);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Users", EnableSession=false)]
        public bool UploadUsers(DataSet ds)
        {
            clsUpload objUpload = new clsUpload(mDB);
            return objUpload.UploadUsers(ds);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Emails", EnableSession=false)]
        public bool UploadEmails(DataSet ds)
        {
            clsUpload objUpload = new clsUpload(mDB);
            return objUpload.UploadEmails(ds);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Traces", EnableSession=false)]
        public bool UploadTraces(DataSet ds)
        {
            clsUpload objUpload = new clsUpload(mDB);
            return objUpload.UploadTraces(ds);
        }
        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Parts", EnableSession=false)]
        public string UploadParts(DataSet ds)
        {
            string strMessage = "";

            clsUpload objUpload = new clsUpload(mDB);
            // UploadParts fills strMessage through ref. The message only appears in the reply when
            // the upload fails.
            bool bResult = objUpload.UploadParts(ds, ref strMessage);

            string strResponse = "";
            if (bResult)
            {
                strResponse = "true";
            }
            else
            {
                // For example, a message of "x" gives the reply "false: (x)".
                strResponse = "false: (" + strMessage + ")";
            }

            return strResponse;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Chars", EnableSession=false)]
        public string UploadChars(DataSet ds)
        {
            string strMessage = "";

            clsUpload objUpload = new clsUpload(mDB);
            // The return value is the characteristic ID. Zero or any negative value counts as
            // failure.
            int lCharID = objUpload.UploadChars(ds, ref strMessage);

            string strResponse = "";
            if (lCharID > 0)
            {
                strResponse = "true";
            }
            else
            {
                strResponse = "false: (" + strMessage + ")";
            }

            return strResponse;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates SPC Explorer Data", EnableSession=false)]
        public bool UploadData(DataSet ds)
        {
            clsUpload objUpload = new clsUpload(mDB);
            return objUpload.UploadData(ds);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Updates Northwind Customers", EnableSession=false)]
        public DataSet UpdateCustomers(DataSet custDS)
        {
            int iTableCount = custDS.Tables.Count;

            for (int iTable = 0; iTable < iTableCount; iTable++)
            {
                DataTable MyTable = custDS.Tables[iTable];
                int iColumnCount = MyTable.Columns.Count;
                int iRowCount = MyTable.Rows.Count;

                for (int i = 0; i < iColumnCount; i++)
                {
                    DataColumn MyColumn = MyTable.Columns[i];
                    Type MyDataType = MyColumn.DataType;
                    String MyName = MyColumn.ColumnName;

                    for (int j = 0; j < iRowCount; j++)
                    {
                        DataRow r = MyTable.Rows[j];

                        string strValue = (r[i].ToString());
                    }
                }
            }

            // The caller gets back the same DataSet instance it sent.
            return (custDS);
        }


        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Get the list of Parts in Database", EnableSession=false)]
        public XmlElement SystemCheck()
        {
            // The XML is built in memory and then parsed again. Only DocumentElement is returned,
            // so the declaration written here is not part of the reply.
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.IndentChars = "\t";
            settings.OmitXmlDeclaration = false;

            StringBuilder sb = new StringBuilder();
            XmlWriter w = XmlWriter.Create(sb, settings);
            
            w.WriteStartDocument();

            clsQADatabase api = new clsQADatabase(true);

            // ************************************
            // Check the database connection
            // ************************************
            string strAppVer = GetVersion(api);
            // The version and write test run first. Each catches its own exceptions and returns
            // the error as text, so a failing database still yields those two fields.
            string strWriteTest = GetWriteTest(api);

            string strMessage = "";

            // The result is reported twice, as a bool and through the ref message. The Connection
            // element joins the two directly, for example "False" followed at once by the message
            // text.
            bool bConnected = api.CheckDatabaseConnection(ref strMessage);

            // ****************************
            // Check to see if that actually did something
            // ****************************
            api.Users.Populate(0);
            // Users.Populate(0) above and Parts.Populate here feed the counts below. Unlike the
            // version and write test, exceptions from these calls and from TraceCount are not
            // caught, so they end the request.
            bool bPartPopulated = api.Parts.Populate();

            int UserCount = api.Users.Count;
            int PartCount = api.Parts.Count;

            string strTraceCount = api.Sundry.TraceCount.ToString();

            // ****************************
            // Generate the XML out
            // ****************************
            w.WriteStartElement("SystemCheck");

            w.WriteElementString("IIS_SERVER", Server.MachineName);
            w.WriteElementString("SQL_SERVER", api.strSQLServer.ToString());
            w.WriteElementString("SQL_DATABASE", api.strSQLDatabase.ToString());

            // No separator is placed between the bool and the message.
            w.WriteElementString("Connection", bConnected.ToString() + strMessage);

            w.WriteElementString("Version", strAppVer);
            w.WriteElementString("TraceCount", strTraceCount);
            w.WriteElementString("PartPopulate", bPartPopulated.ToString());
            w.WriteElementString("UserCount", UserCount.ToString());
            w.WriteElementString("PartCount", PartCount.ToString());
            w.WriteElementString("WriteTest", strWriteTest);
            w.WriteEndElement();

            w.WriteEndDocument();
            // Flush pushes the writer's buffered output into sb. Without it the StringBuilder
            // could hold incomplete XML and LoadXml would throw.
            w.Flush();
            
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());

            return (doc.DocumentElement);
        }

        // ************************************************************
        // ************************************************************
        private string GetVersion(clsQADatabase api)
        {
            // Starting from UTO means the error reply is prefixed with it.
            string strAppVer = UTO;

            try
            {
                // ************************************
                // Verify that we can talk to the Database
                // ************************************
                strAppVer = api.Sundry.Version.ToString();

            }
            catch (Exception eAny)
            {
                // The reply reads "UTO: Error Getting ..." followed by the full exception text,
                // including the stack trace.
                strAppVer = strAppVer + ": Error Getting Sundry::VersionSF from Database: " + eAny.ToString();
                return strAppVer;
            }

            return strAppVer;
        }

        // ************************************************************
        // ************************************************************
        private string GetWriteTest(clsQADatabase api)
        {
            // If WriteTest returns an empty string, the WriteTest element is empty.
            string strWriteTest = "";

            try
            {
                // ************************************
                // Verify that we can talk to the Database
                // ************************************
                strWriteTest = api.Sundry.WriteTest();
            }
            catch (Exception eAny)
            {
                // On failure the error text, which starts with a colon, replaces the WriteTest
                // result.
                strWriteTest = ": Unable to Write to Sundry::WriteTest: " + eAny.ToString();
            }

            return strWriteTest;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod(Description = "Get the list of Parts in Database", EnableSession=false)]
        public XmlElement getPartNames()
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.IndentChars = "\t";
            settings.OmitXmlDeclaration = false;

            StringBuilder sb = new StringBuilder();
            XmlWriter w = XmlWriter.Create(sb, settings);

            w.WriteStartDocument();
            // The root element is PARTS, with one Part child for each loaded part.
            w.WriteStartElement("PARTS");

            clsQADatabase api = new clsQADatabase(true);

            // ************************************
            // Populate the part names
            // ************************************
            bool bPopulated = api.Parts.Populate();
            // If Populate returns false the count stays 0, and the reply is an empty PARTS
            // element.
            int iPartCount = 0;

            if (bPopulated)
            {
                iPartCount = api.Parts.Count;
            }

            for (int i = 0; i < iPartCount; i++)
            {
                QAPart oPart = api.Parts[i];

                w.WriteStartElement("Part");

                w.WriteElementString("ID", oPart.lPartID.ToString());
                w.WriteElementString("Name", oPart.strPartName);
                w.WriteElementString("Description", oPart.strPartName);

                w.WriteEndElement();
            }

            w.WriteEndElement();
            w.WriteEndDocument();
            w.Flush();

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());

            return (doc.DocumentElement);
        }

        // ************************************************************
        // ************************************************************
        [WebMethod]
        public XmlElement getCharNames(int lPartID)
        {
            // This object is constructed with false, and its settings are then loaded through mDB
            // before any query runs.
            clsQADatabase api = new clsQADatabase(false);

            // Connect to the Database
            mDB.GetDatabaseSettings(api);

            // ****************************
            // Get the Part
            // ****************************
            api.Parts.Populate(lPartID);

            int lPartCount = api.Parts.Count;
            // Only the first loaded part is used. If none is found, an empty Chars element is
            // returned before any writer is created.
            if (lPartCount == 0) return new XmlDocument().CreateElement("Chars");

            // ****************************
            // Populate the part names
            // ****************************
            QAPart oPart = api.Parts[0];
            
            // Characteristics are loaded only after the part has been found.
            oPart.Characteristics.Populate(0);
            int iCharCount = oPart.Characteristics.Count;

            // ****************************
            // Write to XML
            // ****************************
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.IndentChars = "\t";
            // The declaration is omitted here. The returned element would not carry it in any
            // case.
            settings.OmitXmlDeclaration = true;

            StringBuilder sb = new StringBuilder();
            XmlWriter w = XmlWriter.Create(sb, settings);

            w.WriteStartDocument();
            w.WriteStartElement("Chars");

            // ****************************
            // Write to the XML
            // ****************************
            string[] astrCharNames = new string[iCharCount];

            for (int iChar = 0; iChar < iCharCount; iChar++)
            {
                QACharacteristic oChar = oPart.Characteristics[iChar];

                astrCharNames[iChar] = oChar.strCharName;
                w.WriteStartElement("Char");

                w.WriteElementString("ID", oChar.lCharID.ToString());
                w.WriteElementString("Name", oChar.strCharName);
                // dUSL is formatted with the server's current culture, so the decimal separator
                // can vary, for example "1,5" instead of "1.5".
                w.WriteElementString("USL", oChar.dUSL.ToString());

                w.WriteEndElement();
            }

            w.WriteEndElement();
            w.WriteEndDocument();
            w.Flush();

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());

            return (doc.DocumentElement);
        }

        /// <summary>
        /// Returns the markup as a string rather than an element. When no user is found, the
        /// literal "&lt;Users /&gt;" keeps the same root name.
        /// </summary>
        [WebMethod]
        public string getUser(int lUserID)
        {
            clsQADatabase api = new clsQADatabase(false);
            // Settings come from the application configuration here, not from mDB as in
            // getCharNames.
            api.GetDatabaseFromConfig();

            api.Users.Populate(lUserID);

            int iUserCount = api.Users.Count;
            if (iUserCount == 0) return "<Users />";

            // ****************************
            // Get the User
            // ****************************
            QAUser oUser = api.Users[0];

            // ****************************
            // Write to XML
            // ****************************
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.IndentChars = "\t";
            settings.OmitXmlDeclaration = true;

            StringBuilder sb = new StringBuilder();
            XmlWriter w = XmlWriter.Create(sb, settings);

            w.WriteStartDocument();
            w.WriteStartElement("Users");

            // ****************************
            // Write to the XML
            // ****************************
            {
                w.WriteStartElement("User");

                w.WriteElementString("ID", oUser.UserID.ToString());
                w.WriteElementString("Name", oUser.UserName);
                w.WriteElementString("PrivID", oUser.PrivID.ToString());

                w.WriteEndElement();
            }

            w.WriteEndElement();
            w.WriteEndDocument();
            w.Flush();

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());

           // InnerXml is the text of the whole document. It has no declaration because
           // OmitXmlDeclaration is true.
           return (doc.InnerXml);
        }

        /// <summary>
        /// Scans every appSettings entry of the configuration opened by OpenExeConfiguration and
        /// echoes each one to the console. CompareTo is case-sensitive and uses the current
        /// culture. The loop does not stop at a match, so the last matching key wins. If nothing
        /// matches, the result is "".
        /// </summary>
        private string GetConfig(string strKey, string strConfigFile)
        {
            System.Configuration.Configuration rootWebConfig = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);

            System.Configuration.KeyValueConfigurationCollection oKeys = rootWebConfig.AppSettings.Settings;

            string strValue = "";

            foreach (System.Configuration.KeyValueConfigurationElement oKVP in oKeys)
            {
                Console.WriteLine("Key: {0}", oKVP.Key);
                Console.WriteLine("Value: {0}", oKVP.Value);

                Console.WriteLine();
                if (oKVP.Key.CompareTo(strKey) == 0)
                {
                    Console.WriteLine("Match Found: Value: {0}", oKVP.Value);

                    strValue = oKVP.Value;
                }
                else
                {
                    Console.WriteLine("No Match: Value: {0}", oKVP.Value);
                }
            }

            return strValue;
        }

        private string GetConfig(string strKey)
        {
            // A missing key returns "" instead of null because of the ?? operator.
            return System.Configuration.ConfigurationManager.AppSettings.Get(strKey) ?? "";
        }


        // ************************************************************
        // ************************************************************
        // SANDBOX
        // ************************************************************
        // ************************************************************
        [WebMethod]
        public string HelloWorld()
        {
            return "Hello World";
        }

        // ************************************************************
        // ************************************************************
        [WebMethod]
        public long Multiply(int a, int b)
        {
            // Casting to long before multiplying keeps the product from overflowing int. For
            // example, 100000 × 100000 = 10,000,000,000, which exceeds int.MaxValue but fits in a
            // long.
            return (long)a * b;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod]
        public long StringLength(string strXML)
        {
            // A null argument throws NullReferenceException.
            return strXML.Length;
        }

        // ************************************************************
        // ************************************************************
        private string GetChartFileURL(string strPath)
        {
            // GetRandomFileName returns a name with a dot and an extension. Everything before the
            // dot is kept and ".jpg" is added, so "abcdefgh.xyz" becomes "abcdefgh.jpg".
            string strFileNameShort = System.IO.Path.GetRandomFileName();
            int iExtensionIndex = strFileNameShort.IndexOf(".");
            strFileNameShort = strFileNameShort.Substring(0, iExtensionIndex) + ".jpg";

            string strURL = System.Web.HttpContext.Current.Request.Url.AbsoluteUri;
            string subURL = System.Web.HttpContext.Current.Request.Url.AbsolutePath;

            // Cutting the absolute path out of the absolute URI leaves only the scheme, host and
            // port.
            int iIndex = strURL.IndexOf(subURL);

            strURL = strURL.Substring(0, iIndex);

            // ToAbsolute adds the application's virtual root, so the URL stays correct when the
            // application runs in a sub-directory.
            strURL = strURL + VirtualPathUtility.ToAbsolute("~/Charts/") + strFileNameShort;

            strPath = Server.MapPath("Charts/" + strFileNameShort);

            return strURL;
        }

        // ************************************************************
        // ************************************************************
        [WebMethod]
        public string SPC(string strXML)
        {
            // ****************************
            // Create an Output File name
            // ****************************
            string strFileNameShort = System.IO.Path.GetRandomFileName();
            // The file name is built the same way as in GetChartFileURL. The URL and the physical
            // path below share this one random name.
            int iExtensionIndex = strFileNameShort.IndexOf(".");
            strFileNameShort = strFileNameShort.Substring(0, iExtensionIndex) + ".jpg";

            string strURL = System.Web.HttpContext.Current.Request.Url.AbsoluteUri;
            string subURL = System.Web.HttpContext.Current.Request.Url.AbsolutePath;

            int iIndex = strURL.IndexOf(subURL);

            strURL = strURL.Substring(0, iIndex);

            strURL = strURL + VirtualPathUtility.ToAbsolute("~/Charts/") + strFileNameShort;

            // MapPath maps this relative path from the current request's directory to the physical
            // file that CreateFile writes later.
            string strPath = Server.MapPath("Charts/" + strFileNameShort);

            // ****************************
            // Test for the function Calls
            // ****************************

            QAChart.Chart oChart = new QAChart.Chart();

            // A region must be added before Regions(1) can return it.
            oChart.AddRegion();

            QAChart.Region oRegion = oChart.Regions(1);

            QAChart.GlobalOptions oGO = oChart.GlobalOptions();
            QAChart.AnalysisOptions oAO = oRegion.AnalysisOptions();

            QAChart.StringTable oST = oChart.StringTables(XAXISLABELSOURCE);

            // ****************************
            // ****************************
            oChart.ChartType = ChartType.CHART_XBARS;
            oChart.BackColor = 16777215;

            oAO.CurveFitType = NORMALCURVEFIT;

            // Statistics are shown, and x-axis labels are taken from the string table fetched
            // above.
            oGO.ShowStats = true;
            oGO.xAxisLabelSource1 = XAXISLABELSOURCE;

            // ****************************
            // Load XML and get all the App level attributesof the data
            // ****************************
            XmlDocument oDs = new XmlDocument();
            // With no resolver set, loading does not fetch any external resources that the
            // document refers to.
            oDs.XmlResolver = null;
            oDs.LoadXml(strXML);

            // The root must be StraightTableBox. Otherwise this returns null and the next line
            // throws NullReferenceException.
            XmlNode oStraightTableBox = oDs.SelectSingleNode("StraightTableBox");
            XmlNodeList oValueList = oStraightTableBox.SelectNodes("Value");

            foreach (XmlNode oValue in oValueList)
            {
                // ****************************
                // Get the Values from XML
                // ****************************
                XmlNode oXn_LOS = oValue.SelectSingleNode("LOS");
                XmlNode oXn_MRN = oValue.SelectSingleNode("VisitID");
                XmlNode oXn_DischargeDate = oValue.SelectSingleNode("DischargeDate");

                // Each Value needs LOS, VisitID and DischargeDate children; if one is missing,
                // InnerText is read from null and throws.
                string strLOS = oXn_LOS.InnerText;
                string strMRN = oXn_MRN.InnerText;
                string strDischargeDate = oXn_DischargeDate.InnerText;

                // ****************************
                // ****************************
                long lSubGroup = GetGroup(oRegion, strLOS);

                // GetGroup turns the LOS text into a subgroup number and creates subgroups up to
                // it. Values with the same LOS go into one subgroup, and later values overwrite
                // its DateTime and its label in the string table.
                QAChart.SubGroup oSubGroup = oRegion.SubGroups(lSubGroup);
                oSubGroup.AddItemString(strMRN);
                oSubGroup.DateTime = strDischargeDate;

                // ****************************
                // ****************************
                oST.Items(lSubGroup).Value = GetMonth(strLOS);
            }

            // ****************************
            // ****************************
            //"Add more zones if needed
            QAChart.Zone Z1 = oChart.Zones(1);
            QAChart.Zone Z2 = oChart.Zones(2);
            QAChart.Zone Z3 = oChart.Zones(3);
            QAChart.Zone Z4 = oChart.Zones(4);
            
            // Zones 1 and 3 get zero size, and zones 2 and 4 get width 1 and height 0.5.
            Z1.Width = 0.000000;
            Z1.Height = 0.000000;
            Z2.Width = 1.000000;
            Z2.Height = 0.500000;
            Z3.Width = 0.000000;
            Z3.Height = 0.000000;
            Z4.Width = 1.000000;
            Z4.Height = 0.500000;
            // Recalculate runs after all subgroups and zones are set, so the rendered image
            // reflects them.
            oChart.Recalculate();

            // ****************************
            // Object initialization
            // ****************************
            QAChart.JPEG oJPEG = oChart.JPEG();
            // The image is 800 by 600 pixels at JPEG quality 99.
            oJPEG.Width =  800;
            oJPEG.Height = 600;
            oJPEG.Quality = 99;

            oJPEG.Filename = strPath;
            // Writes the file into the Charts folder. The returned URL names the same file.
            oJPEG.CreateFile();

            // ****************************
            // Return
            // ****************************
            return strURL;
        }

        // ************************************************************
        // ************************************************************
        private long GetGroup(QAChart.Region oRegion, string strMonth)
        {
            // Convert.ToInt64 throws FormatException for non-numeric text and returns 0 for null.
            // For example, "5" gives 5.
            long lGroup = System.Convert.ToInt64(strMonth);
            long lGroupCount = oRegion.SubGroupCount();

            // Subgroups are only ever added, never removed. With 3 existing and "5" requested, the
            // loop runs for i = 3 and i = 4, adds two subgroups, and returns 5.
            if (lGroup > lGroupCount)
            {
                // ****************************
                // Create subgroups up to lGroup
                // ****************************
                for (long i = lGroupCount; i < lGroup; i++)
                {
                    oRegion.AddSubGroup();
                }
            }

            return lGroup;
        }

        // ************************************************************
        // ************************************************************
        private string GetMonth(string strMonth)
        {
            // Only the exact strings "1" to "12" map to a month. Anything else, including "01" or
            // " 1", returns "".
            string strReturn = "";

            switch (strMonth)
            {
                case "1":
                    strReturn = "Jan";
                    break;
                case "2":
                    strReturn = "Feb";
                    break;
                case "3":
                    strReturn = "Mar";
                    break;
                case "4":
                    strReturn = "Apr";
                    break;
                case "5":
                    strReturn = "May";
                    break;
                case "6":
                    strReturn = "Jun";
                    break;
                case "7":
                    strReturn = "Jul";
                    break;
                case "8":
                    strReturn = "Aug";
                    break;
                case "9":
                    strReturn = "Sep";
                    break;
                case "10":
                    strReturn = "Oct";
                    break;
                case "11":
                    strReturn = "Nov";
                    break;
                case "12":
                    strReturn = "Dec";
                    break;
            }

            return strReturn;
        }
    }
}
