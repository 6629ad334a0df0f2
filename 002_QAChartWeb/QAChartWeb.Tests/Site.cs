using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Xunit;

// Every test shares the site and its server database.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace QAChartWeb.Tests
{
    /// <summary>The server database the site reads and writes, reached with parameters.</summary>
    static class Db
    {
        static string Cnx
        {
            get
            {
                var c = ConfigurationManager.AppSettings;
                return "Data Source=" + c["SQLServer"] + ";Database=" + c["SQLDatabase"] + ";UID=" + c["SQLUser"] + ";PWD=" + c["SQLPassword"];
            }
        }

        public static object Scalar(string sql, params object[] values)
        {
            using (var cnn = new SqlConnection(Cnx))
            {
                cnn.Open();
                var cmd = new SqlCommand(sql, cnn);
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>Adds a row and returns its ID.</summary>
        public static int Insert(string sql, params object[] values)
        {
            return Convert.ToInt32(Scalar(sql + "; SELECT @@IDENTITY;", values));
        }

        public static string Unique(string prefix)
        {
            return prefix + Guid.NewGuid().ToString("N").Substring(0, 8);
        }
    }

    /// <summary>HTTP to the site as nginx serves it.</summary>
    static class Web
    {
        public static readonly string Url = ConfigurationManager.AppSettings["Site"];

        public static string Get(string path)
        {
            using (var wc = new WebClient()) return wc.DownloadString(Url + path);
        }

        public static string Post(string path, NameValueCollection form)
        {
            using (var wc = new WebClient()) return Encoding.UTF8.GetString(wc.UploadValues(Url + path, form));
        }

        /// <summary>A service method called with HttpGet: its XML answer.</summary>
        public static XElement Call(string method, string query = "")
        {
            return XElement.Parse(Get("QADataService.asmx/" + method + query));
        }
    }

    /// <summary>SpcPage as a browser holds it: each post sends back its hidden fields with the fields given.</summary>
    class SpcPage
    {
        public string Html = Web.Get("SpcPage.aspx");

        // Hidden fields the tree's script has changed since the page came.
        readonly NameValueCollection changed = new NameValueCollection();

        NameValueCollection Hidden()
        {
            var form = new NameValueCollection();
            foreach (Match m in Regex.Matches(Html, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]+\" value=\"([^\"]*)\""))
                form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
            foreach (string name in changed) form[name] = changed[name];
            return form;
        }

        /// <summary>Posts back with name/value pairs, e.g. "txtID", "3", "btnRefresh_User", "Refresh".</summary>
        public string Post(params string[] fields)
        {
            var form = Hidden();
            for (int i = 0; i < fields.Length; i += 2) form[fields[i]] = fields[i + 1];
            changed.Clear();
            return Html = Web.Post("SpcPage.aspx", form);
        }

        /// <summary>Expands a node (e.g. "0_0", "TREEROOT_USER") by the tree's populate callback: the child nodes' HTML, or "*" for none.</summary>
        public string Expand(string nodeId, string value)
        {
            var form = Hidden();
            form["__CALLBACKID"] = "TreeView1";
            form["__CALLBACKPARAM"] = nodeId + "|" + value + "|||";
            string reply = Web.Post("SpcPage.aspx", form);
            // "<length>|<event validation><nodes>", kept as the tree's script keeps it.
            int bar = reply.IndexOf('|'), length = int.Parse(reply.Substring(0, bar));
            changed["__EVENTVALIDATION"] = reply.Substring(bar + 1, length);
            changed["TreeView1_PopulatedStates"] = form["TreeView1_PopulatedStates"] + nodeId + "|";
            changed["TreeView1_ExpandStates"] = form["TreeView1_ExpandStates"] + nodeId + "|";
            return reply.Substring(bar + 1 + length);
        }

        /// <summary>The node ID (e.g. "0_2_1") of the node showing text in the nodes' HTML.</summary>
        public static string NodeId(string nodes, string text)
        {
            return Regex.Match(nodes, "id=\"TreeView1_([0-9_]+)_txt\"[^>]*>" + text + "<").Groups[1].Value;
        }

        /// <summary>The value of an input (its client ID), "" when it has none.</summary>
        public string Value(string id)
        {
            string input = Regex.Match(Html, "<input [^>]*id=\"" + id + "\"[^>]*>").Value;
            return WebUtility.HtmlDecode(Regex.Match(input, "value=\"([^\"]*)\"").Groups[1].Value);
        }

        public bool Shows(string id)
        {
            return Html.Contains("id=\"" + id + "\"");
        }
    }

    /// <summary>SOAP for the methods taking a DataSet (HttpGet and HttpPost take none), with the action the task manager's client sends.</summary>
    static class Soap
    {
        const string Ns = "http://www.lantelin.com/";

        /// <summary>Calls method(ds) and returns its result element.</summary>
        public static XElement Call(string method, DataSet ds, string param = "ds")
        {
            var body = new StringBuilder();
            using (XmlWriter w = XmlWriter.Create(body, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("soap", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/");
                w.WriteStartElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/");
                w.WriteStartElement(method, Ns);
                w.WriteStartElement(param, Ns);
                ds.WriteXmlSchema(w);
                ds.WriteXml(w, XmlWriteMode.DiffGram);
            }
            using (var wc = new WebClient())
            {
                wc.Headers["Content-Type"] = "text/xml; charset=utf-8";
                wc.Headers["SOAPAction"] = "\"" + Ns + method + "\"";
                string reply = wc.UploadString(Web.Url + "QADataService.asmx", body.ToString());
                return XElement.Parse(reply).Descendants(XName.Get(method + "Result", Ns)).Single();
            }
        }

        /// <summary>A one-table, one-row DataSet from name/value pairs, e.g. Table("User", "UserID", 5, "UserName", "ann").</summary>
        public static DataSet Table(string name, params object[] columns)
        {
            var dt = new DataTable(name);
            var row = new object[columns.Length / 2];
            for (int i = 0; i < columns.Length; i += 2)
            {
                dt.Columns.Add((string)columns[i], columns[i + 1].GetType());
                row[i / 2] = columns[i + 1];
            }
            dt.Rows.Add(row);
            var ds = new DataSet("Upload");
            ds.Tables.Add(dt);
            return ds;
        }
    }
}
