/*
 * Calls the QAService web service at QADataService.asmx and checks its answers and what it writes
 * to the server database. Read and sample methods go through Web.Call as HttpGet requests with
 * query strings, and each result is parsed as XML. Methods that take a DataSet go through
 * Soap.Call, which sends the set's schema and diffgram inside a SOAP envelope. Upload tests give
 * their rows a random source ID and find them again by SourceID or DataSourceID. A few tests check
 * that uploads which cannot place a row answer false.
 */
using System;
using System.Data;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using Xunit;

namespace QAChartWeb.Tests
{
    /// <summary>QADataService.asmx (class QAService): the read methods by HttpGet, the uploads by SOAP as the task manager sends them.</summary>
    public class ServiceTests
    {
        [Fact]
        public void ServiceCheck_NamesTheConfiguredDatabase()
        {
            // Value is the text of the returned string element.
            string text = Web.Call("ServiceCheck").Value;
            Assert.StartsWith("Web Service Listening", text);
            // The reply names the database set in the site's configuration.
            Assert.Contains("SQLDatabase: QAServer", text);
        }

        [Fact]
        public void SystemCheck_ConnectsReadsSundryAndWrites()
        {
            XElement x = Web.Call("SystemCheck");
            Assert.Equal("True", (string)x.Element("Connection"));
            Assert.Equal("51", (string)x.Element("Version"));
            Assert.Equal("5", (string)x.Element("TraceCount"));
            // WriteTest only has to parse as a date and time.
            Assert.True(DateTime.TryParse((string)x.Element("WriteTest"), out _));
        }

        [Fact]
        public void getPartNames_ListsEveryPart()
        {
            string name = Db.Unique("Part");
            int id = Db.Insert("INSERT INTO Part (PartName) VALUES (@p0)", name);
            // Single fails if the unique name matched no part or more than one.
            XElement part = Web.Call("getPartNames").Elements("Part").Single(p => (string)p.Element("Name") == name);
            Assert.Equal(id.ToString(), (string)part.Element("ID"));
        }

        [Fact]
        public void getCharNames_ListsThePartsCharacteristics()
        {
            int part = Db.Insert("INSERT INTO Part (PartName) VALUES (@p0)", Db.Unique("Part"));
            Db.Insert("INSERT INTO Characteristic (CharName, PartID, USL) VALUES ('Length', @p0, 12.5)", part);
            Db.Insert("INSERT INTO Characteristic (CharName, PartID, USL) VALUES ('Width', @p0, 3)", part);
            XElement chars = Web.Call("getCharNames", "?lPartID=" + part);
            // Sorting makes the check independent of the order of the rows.
            Assert.Equal(new[] { "Length", "Width" }, chars.Elements("Char").Select(c => (string)c.Element("Name")).OrderBy(n => n));
            // A USL stored as 12.5 comes back as the text "12.5".
            Assert.Equal("12.5", (string)chars.Elements("Char").First(c => (string)c.Element("Name") == "Length").Element("USL"));
        }

        [Fact]
        public void getUser_ReturnsNameAndPrivilege()
        {
            string name = Db.Unique("U");
            int id = Db.Insert("INSERT INTO [User] (UserName, PrivID) VALUES (@p0, 7)", name);
            // getUser returns a string that is itself XML, so its text is parsed a second time to
            // reach the User element.
            XElement user = XElement.Parse(Web.Call("getUser", "?lUserID=" + id).Value).Element("User");
            Assert.Equal(name, (string)user.Element("Name"));
            Assert.Equal("7", (string)user.Element("PrivID"));
        }

        [Fact]
        public void UploadPrivileges_AddsTheRowsUnderTheirSourceID()
        {
            string name = Db.Unique("Priv");
            // Random.Next excludes its upper bound, so the source ID falls between 100000 and
            // 899999.
            int source = new Random().Next(100000, 900000);
            // Soap.Table takes each column's type from its value, so the short makes Admin a
            // 16-bit column. Booleans come back as the text "true".
            Assert.Equal("true", Soap.Call("UploadPrivileges", Soap.Table("Privilege", "PrivID", source, "PrivName", name, "Admin", (short)1)).Value);
            Assert.Equal(name, Db.Scalar("SELECT PrivName FROM Privilege WHERE SourceID=@p0", source));
        }

        [Fact]
        public void UploadUsers_AddsTheRowsUnderTheirSourceID()
        {
            string name = Db.Unique("U");
            int source = new Random().Next(100000, 900000);
            Assert.Equal("true", Soap.Call("UploadUsers", Soap.Table("User", "UserID", source, "UserName", name, "PrivID", 2)).Value);
            Assert.Equal(name, Db.Scalar("SELECT UserName FROM [User] WHERE SourceID=@p0", source));
        }

        [Fact]
        public void UploadTraces_AddsTheRowsUnderTheirSourceID()
        {
            string name = Db.Unique("T");
            int source = new Random().Next(100000, 900000);
            Assert.Equal("true", Soap.Call("UploadTraces", Soap.Table("Trace", "TraceID", source, "TraceName", name)).Value);
            Assert.Equal(name, Db.Scalar("SELECT TraceName FROM Trace WHERE SourceID=@p0", source));
        }

        [Fact]
        public void UploadParts_AddsTheRowsUnderTheirSourceID()
        {
            string name = Db.Unique("Part");
            int source = new Random().Next(100000, 900000);
            Assert.Equal("true", Soap.Call("UploadParts", Soap.Table("Part", "PartID", source, "PartName", name)).Value);
            Assert.Equal(name, Db.Scalar("SELECT PartName FROM Part WHERE SourceID=@p0", source));
        }

        [Fact]
        public void UploadChars_AddsTheCharacteristicToThePartOfThatName()
        {
            string part = Db.Unique("Part");
            int partID = Db.Insert("INSERT INTO Part (PartName) VALUES (@p0)", part);
            int source = new Random().Next(100000, 900000);
            // The sent PartID is 0; the service finds the part by PartName, so the stored row
            // carries the real partID.
            Assert.Equal("true", Soap.Call("UploadChars", Soap.Table("Characteristic", "CharID", source, "CharName", "Bore", "PartID", 0, "PartName", part)).Value);
            Assert.Equal("Bore", Db.Scalar("SELECT CharName FROM Characteristic WHERE SourceID=@p0 AND PartID=@p1", source, partID));
        }

        [Fact]
        public void UploadData_AddsTheValueUnderTheNamedCharUserAndTrace()
        {
            string part = Db.Unique("Part"), user = Db.Unique("U"), trace = Db.Unique("T");
            int partID = Db.Insert("INSERT INTO Part (PartName) VALUES (@p0)", part);
            int charID = Db.Insert("INSERT INTO Characteristic (CharName, PartID) VALUES ('Bore', @p0)", partID);
            int userID = Db.Insert("INSERT INTO [User] (UserName) VALUES (@p0)", user);
            int traceID = Db.Insert("INSERT INTO Trace (TraceName) VALUES (@p0)", trace);
            int source = new Random().Next(100000, 900000);
            // Every ID is sent as 0. The service must resolve the characteristic, user and trace
            // from the part, char, user and trace names.
            DataSet ds = Soap.Table("Data", "DataID", source, "CharID", 0, "UserID", 0, "Value", 4.25, "DateTime", new DateTime(2024, 3, 1),
                "PartName", part, "CharName", "Bore", "UserName", user, "TraceID1", 0, "TraceName1", trace, "Trace1", "Lot 7");
            Assert.Equal("true", Soap.Call("UploadData", ds).Value);
            Assert.Equal(4.25, Db.Scalar("SELECT Value FROM Data WHERE DataSourceID=@p0 AND CharID=@p1 AND UserID=@p2", source, charID, userID));
            // The trace is also resolved by name, and the Trace1 text is stored as sent.
            Assert.Equal("Lot 7", Db.Scalar("SELECT Trace1 FROM Data WHERE DataSourceID=@p0 AND TraceID1=@p1", source, traceID));
        }

        // The uploads answer false for rows they cannot place, and UploadChars says why.
        [Fact]
        public void UploadChars_WithoutPartColumnsOrAKnownPart_ReportsWhy()
        {
            // The table has no PartID or PartName columns at all.
            Assert.Contains("Part Columns Not Found", Soap.Call("UploadChars", Soap.Table("Characteristic", "CharID", 1, "CharName", "Bore")).Value);
            string part = Db.Unique("Part");
            // These columns are present, but the part name exists nowhere.
            string reply = Soap.Call("UploadChars", Soap.Table("Characteristic", "CharID", 1, "CharName", "Bore", "PartID", 0, "PartName", part)).Value;
            Assert.StartsWith("false: (", reply);
            Assert.Contains("Part Not Found: " + part, reply);
        }

        [Fact]
        public void UploadData_WithoutItsColumnsOrAKnownPart_AddsNothing()
        {
            int source = new Random().Next(100000, 900000);
            // The table lacks the name and ID columns that the service needs.
            Assert.Equal("false", Soap.Call("UploadData", Soap.Table("Data", "DataID", source, "Value", 1.5)).Value);
            Assert.Equal("false", Soap.Call("UploadData", Soap.Table("Data", "DataID", source, "CharID", 0, "UserID", 0, "Value", 1.5,
                "PartName", Db.Unique("Part"), "CharName", "Bore", "UserName", "nobody")).Value);
            // ExecuteScalar returns null when no row matches, so null here means neither call
            // stored anything.
            Assert.Null(Db.Scalar("SELECT DataID FROM Data WHERE DataSourceID=@p0", source));
        }

        [Fact]
        public void UploadEmails_AddsTheRows()
        {
            string subject = Db.Unique("Subject");
            Assert.Equal("true", Soap.Call("UploadEmails", Soap.Table("EmailTrail", "EmailTrailID", 1, "Subject", subject, "EmailTo", "qa@example.com", "Body", "Out of control")).Value);
            Assert.Equal("qa@example.com", Db.Scalar("SELECT EmailTo FROM EmailTrail WHERE Subject=@p0", subject));
        }

        [Fact]
        public void UploadPrivilegesDebug_AddsOneAndReportsTheCounts()
        {
            string name = Db.Unique("Priv");
            // This call is a plain HttpGet with a privilege name; the answer is a text log of
            // counts.
            string log = Web.Call("UploadPrivilegesDebug", "?strPrivName=" + name).Value;
            // Takes the number after "(Before): "; tests do not run in parallel, so no other test
            // can change the count in between.
            int before = int.Parse(System.Text.RegularExpressions.Regex.Match(log, @"\(Before\): (\d+)").Groups[1].Value);
            Assert.Contains("PrivCount (After): " + (before + 1), log);
            Assert.Equal(1, Convert.ToInt32(Db.Scalar("SELECT COUNT(*) FROM Privilege WHERE PrivName=@p0", name)));
        }

        [Fact]
        public void UpdateCustomers_ReturnsTheDataSetItWasGiven()
        {
            // The parameter element must be named custDS to match this method; Soap.Call uses "ds"
            // unless told otherwise.
            XElement ds = Soap.Call("UpdateCustomers", Soap.Table("Customers", "CustomerID", "ALFKI", "City", "Berlin"), "custDS");
            Assert.Equal("Berlin", (string)ds.Descendants("City").Single());
        }

        [Fact]
        public void SandboxMethods_Answer()
        {
            Assert.Equal("Hello World", Web.Call("HelloWorld").Value);
            // 6 × 7 = 42; StringLength returns the length of the text, so "abcde" gives 5.
            Assert.Equal("42", Web.Call("Multiply", "?a=6&b=7").Value);
            Assert.Equal("5", Web.Call("StringLength", "?strXML=abcde").Value);
        }

        [Fact]
        public void SPC_WritesTheChartAndReturnsItsURL()
        {
            // A minimal chart input with one Value row.
            string xml = "<StraightTableBox><Value><LOS>2</LOS><VisitID>V1</VisitID><DischargeDate>2024-02-01</DischargeDate></Value></StraightTableBox>";
            // The XML is escaped so that its angle brackets survive in the query string.
            string url = Web.Call("SPC", "?strXML=" + Uri.EscapeDataString(xml)).Value;
            Assert.StartsWith(Web.Url + "Charts/", url);
            using (var wc = new WebClient())
            {
                byte[] jpeg = wc.DownloadData(url);
                Assert.Equal("image/jpeg", wc.ResponseHeaders["Content-Type"]);
                // Every JPEG file starts with the bytes FF D8.
                Assert.Equal(new byte[] { 0xFF, 0xD8 }, jpeg.Take(2));
            }
        }
    }
}
