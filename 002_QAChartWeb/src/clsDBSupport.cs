/*
 * Reads database settings from the appSettings section of web.config and turns them either into
 * fields on a clsQADatabase object or into an OLE DB connection string. Both public methods read
 * the same keys through GetConfig, which gives an empty string for any key that is missing or
 * cannot be read. The DataSource key picks the provider: Access, SQLServer, or one of the SQL
 * Express or SQL version names.
 */
using System;
using System.Configuration;

namespace QAChartWeb
{

public class clsDBSupport 
{
    public bool GetDatabaseSettings(MIMENO.clsQADatabase api) 
    {

        // Set the Database type using settings from web.config
        // Data Source (Access, SQLServer, SQLExpress, SQL2005, SQL2008, SQL2010)
        string strDataSource = GetConfig("DataSource");           
        // Missing keys come back as empty strings, never null, so the comparisons below need no
        // null checks.
        string strAccessDB = GetConfig("DatabaseLocation");
        string strAccessUser = GetConfig("UserName");
        string strAccessPassword = GetConfig("Password");

        // Server variables
        string strSQLServer = GetConfig("SQLServer");
        string strSQLDatabase = GetConfig("SQLDatabase");
        string strSQLUser = GetConfig("SQLUser");
        string strSQLPassword = GetConfig("SQLPassword");	

        // SQL Server Authentication
        bool bShareLogin = GetConfig("ShareLogin") == "True";
        // Only the exact text True counts; true or TRUE gives false.
        bool bAutoLogin = GetConfig("AutoLogin") == "True";
        bool bWindowsAuthentication = GetConfig("WindowsAuthentication") == "True";

        //
        // Process the Data Soruce parameters
        int nDataSource = 0;
        // For example, DataSource SQL2008 maps to 2 and SQLServer maps to 1; an empty or unknown
        // value falls back to 0, the Access setting.
        if (strDataSource == "Access") 
        {
            nDataSource = 0;  // Access
        }
        else if(strDataSource == "SQLServer") 
        {
            nDataSource = 1;  // SQL Server
        }
        else if (strDataSource == "SQLExpress" || strDataSource == "SQL2005" || strDataSource == "SQL2008" || strDataSource == "SQL2010") 
        {
            nDataSource = 2;  // SQL Express
        }
        else 
        {
            nDataSource = 0;
        }

        // Copies the chosen provider and credentials into the database object; the return value is
        // true on every path.
        api.nDataSource = nDataSource;
        api.strAccessDatabase = strAccessDB;
        api.strSQLServer = strSQLServer;
        api.strSQLDatabase = strSQLDatabase;
        api.strSQLUsername = strSQLUser;
        api.strSQLPassword = strSQLPassword;
        api.bSQLAutoLogin = bAutoLogin;
        api.bSQLWindowsAuthentication = bWindowsAuthentication;

            return true;
    }

    // Return Connection String
    public string GetConnectionString()
    {
        // Set the Database type using settings from web.config
        string strDataSource = GetConfig("DataSource");             // Data Source (Access, SQLServer, SQLExpress, SQL2005, SQL2008, SQL2010)
        string strAccessDB = GetConfig("DatabaseLocation");         // Location of Access database
        string strAccessUser = GetConfig("UserName");               // Access username
        string strAccessPassword = GetConfig("Password");           // Access password                     

        // Server variables
        string strSQLServer = GetConfig("SQLServer");	        // SQL Server
        string strSQLDatabase = GetConfig("SQLDatabase");       // Database
        string strSQLUser = GetConfig("SQLUser");               // SQL user
        string strSQLPassword = GetConfig("SQLPassword");	        // password

        // SQL Server Authentication
        bool bShareLogin = GetConfig("ShareLogin") == "True";
        bool bAutoLogin = GetConfig("AutoLogin") == "True";
        bool bWindowsAuthentication = GetConfig("WindowsAuthentication") == "True";

        string strCnx = "";
            // An empty or unknown DataSource matches no branch, so the method returns an empty
            // string.
            if (strDataSource == "Access")
            {
                // The DatabaseLocation value is placed after Data Source= as it stands, with no
                // quoting.
                strCnx = "Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source=" + strAccessDB +  ";";
            }
        else if (strDataSource == "SQLServer")
        {
            // The result reads Provider=SQLOLEDB;Server= followed by the server, then ;Database=,
            // ;UID=, ;PWD= with their values, ending in a semicolon.
            strCnx = "Provider=SQLOLEDB;" + "Server=" + strSQLServer + ";" + "Database=" + strSQLDatabase;
            strCnx = strCnx + ";" + "UID=" + strSQLUser + ";" + "PWD=" + strSQLPassword;		
            strCnx = strCnx + ";";
        } 
        else if (strDataSource == "SQLExpress" || strDataSource == "SQL2005" || strDataSource == "SQL2008" || strDataSource == "SQL2010")
        {
            // This branch uses the SQLNCLI provider with Data Source and Initial Catalog keys,
            // written with spaces around the equals signs.
            strCnx = "Provider = SQLNCLI" + ";" + "Data Source = " + strSQLServer + ";" + "Initial Catalog = " + strSQLDatabase;
            strCnx = strCnx + ";" + "UID=" + strSQLUser + ";" + "PWD=" + strSQLPassword;		
            strCnx = strCnx + ";";
        }

        return strCnx;
    }

    private string GetConfig(string strKey) 
    {
        string strValue;
        try 
        {
                // AppSettings.Get returns null for an absent key; that case and any exception both
                // become an empty string.
                strValue = System.Configuration.ConfigurationManager.AppSettings.Get(strKey);
                if (strValue == null)
                {
                    strValue = "";
                }    
        } 
        catch (Exception) 
        {
        strValue = "";
        }
            return strValue;
        }    
    }
}
