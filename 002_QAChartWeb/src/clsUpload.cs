/*
 * Applies uploaded DataSets to the QA database. Each method opens its own clsQADatabase, either
 * with the constructor argument alone, after GetDatabaseFromConfig, or, for traces, with settings
 * from the clsDBSupport passed in. It then hands the data to the matching collection's upload.
 * Characteristic and measurement uploads first resolve the names in each row to database IDs and
 * write those IDs back into the row. Measurement uploads also move trace values into the slots the
 * characteristic assigns.
 */
using System;
using System.Data;

using MIMENO;

namespace QAChartWeb
{
   public class clsUpload
   {
      /// <summary>
      /// Used only by UploadTraces, to apply its database settings.
      /// </summary>
      clsDBSupport mDB;

      public clsUpload(clsDBSupport db)
      {
         mDB = db;
      }


      /// <summary>
      /// Returns true when Upload reports a positive count; the error text it fills stays local.
      /// </summary>
      public bool UploadPrivileges(DataSet ds)
      {
         clsQADatabase QADB = new clsQADatabase(false);
         QADB.GetDatabaseFromConfig();
         QADB.dm("QAWebService::UploadPrivileges");
         string strError = "";
         int nCount = QADB.Privileges.Upload(ds, ref strError);
         return (nCount > 0);
      }

      /// <summary>
      /// Adds one privilege with the given name and returns a text log of the privilege count
      /// before and after the add, e.g. 4 then 5.
      /// </summary>
      public string UploadPrivilegesDebug(string strPrivName)
      {
         string strError = "";
         strError += "In UploadPrivilegesDebug" + Environment.NewLine;
         clsQADatabase QADB = new clsQADatabase(false);
         QADB.GetDatabaseFromConfig();

         QADB.Privileges.Populate(0);
         int iPrivCount = QADB.Privileges.Count;
         strError += "PrivCount (Before): " + iPrivCount.ToString() + Environment.NewLine;

         QAPriv newPriv = new QAPriv(QADB.Privileges);
         newPriv.Name = strPrivName;
         QADB.Privileges.Add(newPriv);

         QADB.Privileges.Populate(0);
         iPrivCount = QADB.Privileges.Count;
         strError += "PrivCount (After): " + iPrivCount.ToString() + Environment.NewLine;

         return strError;
      }

      public bool UploadUsers(DataSet ds)
      {
         clsQADatabase QADB = new clsQADatabase(true);
         int nCount = QADB.Users.Upload(ds);
         return (nCount > 0);
      }

      public bool UploadEmails(DataSet ds)
      {
         clsQADatabase QADB = new clsQADatabase(true);
         return QADB.Emails.Upload(ds);
      }

      /// <summary>
      /// strError is passed by ref, so the part upload's messages reach the caller.
      /// </summary>
      public bool UploadParts(DataSet ds, ref string strError)
      {
         clsQADatabase QADB = new clsQADatabase(true);
         return QADB.Parts.Upload(ds, ref strError);
      }


      /// <summary>
      /// Resolves each row's part by name, stores its ID in the row's PartID column, and passes the
      /// row to that part's characteristic upload. Returns the summed count; strError is reset and
      /// then gathers a line per row.
      /// </summary>
      internal int UploadChars(DataSet ds, ref string strError)
      {
         strError = "In QAWeb::clsUpload::UploadChars" + Environment.NewLine;
         int nCount = 0;
         QAPart QAP;

         clsQADatabase QADB = new clsQADatabase(true);

         foreach (DataTable dt in ds.Tables)
         {
            DataColumn dcName = dt.Columns["PartName"];
            DataColumn dcID   = dt.Columns["PartID"];
            // A table without either column ends the whole call with 0, whatever earlier tables
            // added.
            if ((dcName == null) || (dcID == null))
            {
               strError += "Upload: Part Columns Not Found" + Environment.NewLine;
               return 0;
            }

            foreach (DataRow row in dt.Rows)
            {
               // Appending "" turns a null or DBNull cell into an empty name instead of throwing.
               string strPartName = row[dcName] + "";
               QAP = QADB.Parts.Populate(strPartName);
               if (QAP != null)
               {
                  long lPartID = QAP.lPartID;
                  row[dcID] = lPartID;
                  strError += "Upload: " + QAP.strPartName;
                  nCount += QAP.Characteristics.Upload(dt, row);
               }
               else
               {
                  // Unknown parts are logged and skipped, and the loop carries on.
                  strError += "Upload: Part Not Found: " + strPartName + Environment.NewLine;
               }
            }
         }
         return nCount;
      }

      /// <summary>
      /// Counts consecutive TraceName columns, stopping at the first gap or at 100. TraceName1 to
      /// TraceName3 break at 4 and return 3. TraceName1 and TraceName3 alone return 1. With no
      /// TraceName1 the result is 0.
      /// </summary>
      int GetTraceCount(DataTable dt)
      {
         int nTraceCount = 0;
         for (nTraceCount = 1; nTraceCount <= 100; nTraceCount++)
         {
            DataColumn dcTraceName;
            dcTraceName = dt.Columns["TraceName" + nTraceCount.ToString()];
            if (dcTraceName == null) break;
         }
         return nTraceCount - 1;
      }

      /// <summary>
      /// For each row, resolves the part, characteristic and user names to IDs, remaps the trace
      /// columns to the characteristic's slots, and uploads the row through the characteristic.
      /// Returns true when the summed count is above zero.
      /// </summary>
      public bool UploadData(DataSet ds)
      {
         int nUploadCount = 0;

         QAPart QAP;
         QAUser QAU;
         QATrace QAT;
         QACharacteristic QAC;

         clsQADatabase QADB = new clsQADatabase(false);
         QADB.GetDatabaseFromConfig();

         foreach (DataTable dt in ds.Tables)
         {
            // The count comes only from the TraceName columns, but every TraceIDk and Tracek up to
            // it is also read, so a missing one throws ArgumentException.
            int nTraceCount = GetTraceCount(dt);
            DataColumn dcPartName = dt.Columns["PartName"];
            DataColumn dcCharName = dt.Columns["CharName"];
            DataColumn dcUserName = dt.Columns["UserName"];
            DataColumn dcCharID   = dt.Columns["CharID"];
            DataColumn dcUserID   = dt.Columns["UserID"];

            // A table missing any required column makes the whole call return false after a log
            // entry.
            if ((dcPartName == null) || (dcCharName == null) || (dcUserName == null) || (dcCharID == null) || (dcUserID == null))
            {
               QADB.Log("In UploadData: Null value forces return of False");
               return false;
            }

            foreach (DataRow row in dt.Rows)
            {
               string strPartName = row[dcPartName] + "";
               QAP = QADB.Parts.Populate(strPartName);
               if (QAP != null)
               {
                  string strCharName = row[dcCharName] + "";
                  string strUserName = row[dcUserName] + "";
                  QAC = QAP.Characteristics.Populate(strCharName);
                  QAU = QADB.Users.Populate(strUserName);
                  if (QAC == null)
                  {
                     QADB.Log("In UploadData: Unable to upload, Char is NULL: " + strCharName);
                  }
                  if (QAU == null)
                  {
                     QADB.Log("In UploadData: Unable to upload, User is NULL: " + strUserName);
                  }
                  // A row is uploaded only when both the characteristic and the user resolve; a
                  // missing one was logged above.
                  if ((QAC != null) && (QAU != null))
                  {
                     row[dcCharID] = QAC.lCharID;
                     row[dcUserID] = QAU.UserID;

                     // Trace data is copied out first because the steps below clear and rewrite
                     // the same columns.
                     int[] TraceIDs = new int[nTraceCount];
                     string[] TraceNames = new string[nTraceCount];
                     string[] TraceValues = new string[nTraceCount];
                     int ix;
                     for (ix = 0; ix < nTraceCount; ix++)
                     {
                        string strTraceIDName = "TraceID" + (ix + 1).ToString();
                        string strTraceName = "TraceName" + (ix + 1).ToString();
                        string strTraceValue = "Trace" + (ix + 1).ToString();
                        string strTraceID_data = "" + row[strTraceIDName];
                        string strTraceName_data = "" + row[strTraceName];
                        string strTraceValue_data = "" + row[strTraceValue];
                        int.TryParse(strTraceID_data,out TraceIDs[ix]);
                        TraceNames[ix] = strTraceName_data;
                        TraceValues[ix] = strTraceValue_data;
                     }
                     // Clears every uploaded slot, so a value cannot stay in its upload position
                     // when the characteristic maps it elsewhere.
                     for (ix = 0; ix < nTraceCount; ix++)
                     {
                        string strTraceIDName = "TraceID" + (ix + 1).ToString();
                        string strTraceValue = "Trace" + (ix + 1).ToString();
                        row[strTraceIDName] = DBNull.Value;
                        row[strTraceValue] = DBNull.Value;
                     }

                     // Moves each value to the slot GetSlot returns. TraceName1 "Lot" with Trace1
                     // "A7" and slot 3 gives TraceID3 = Lot's ID and Trace3 = "A7". An unknown
                     // trace or a slot of 0 or less drops the value.
                     for (ix = 0; ix < nTraceCount; ix++)
                     {
                        QAT = QADB.Traces.Populate(TraceNames[ix]);
                        if (QAT != null)
                        {
                           int lTraceID = QAT.lTraceID;
                           int nSlot = QAC.GetSlot(lTraceID,true);
                           if (nSlot > 0)
                           {
                              row["TraceID" + nSlot.ToString()] = lTraceID;
                              row["Trace" + nSlot.ToString()] = TraceValues[ix];
                           }
                        }
                     }

                     nUploadCount += QAC.UploadData(dt, row);
                  }
               }
            }
         }

         return (nUploadCount > 0);
      }


      /// <summary>
      /// Takes its database settings from the clsDBSupport passed to the constructor; true when the
      /// upload count is above zero.
      /// </summary>
      public bool UploadTraces(DataSet ds)
      {
         clsQADatabase QADB = new clsQADatabase(false);
         mDB.GetDatabaseSettings(QADB);
         return QADB.Traces.Upload(ds) > 0;
      }

   }

}
