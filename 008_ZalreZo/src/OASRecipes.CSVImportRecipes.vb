' Imports recipe settings from delimited text lines into the recipe store and reports how many
' recipes were added and updated. The first line is a header: its titles are matched to known
' settings, and the character after "Recipe Name" sets the delimiter. From the header the method
' builds a list of parameter names and a value array of the same length, in a fixed order. Each
' later line is split by a quote-aware parser and checked against the header's column count. Its
' recipe is then looked up by name through Recipes.GetRecipe, or created with SecureAddRecipe, and
' written in one SecureSetRecipe_Parameter_Values call. Failing rows are collected as row numbers,
' counted from 1 at the first line after the header.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Data.SqlClient
Imports MongoDB.Bson
Imports Newtonsoft.Json.Linq
Imports System.Reflection
Imports System.Data.Common
Imports Google.Protobuf.WellKnownTypes
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Linq.Expressions
Imports System.Net.Mail
Imports MongoDB.Driver
Imports MongoDB.Bson.Serialization
Imports DnsClient
Imports Microsoft.Identity.Client.NativeInterop
Imports MongoDB.Driver.Linq
Imports System.Net.Mime.MediaTypeNames
Imports System.Threading.Channels
Imports ToolboxVB

Partial Class OASRecipes


    ''' <summary>
    ''' Returns a two-element array: element 0 is "Success" or "Error" and element 1 is the message
    ''' for the caller. Lines are handled in order, and each valid row is written before the next
    ''' line is parsed. This method makes no attempt to undo rows already written when a later row
    ''' fails. A Nothing array makes the length check throw, and the outer Catch turns that into a
    ''' "Main Exception Error" result.
    ''' </summary>
    Private Shared Function localCSVImportRecipesProcess(RecipeStrings() As String) As String()
        ' Dim aRetStr(1) allocates indexes 0 and 1, and every return path below fills both of
        ' them.
        Dim aRetStr(1) As String
        Try
            ' Counts data lines after the header, blank lines included. It is advanced only after
            ' a line has been parsed, so during parsing the current row's number is I + 1 and
            ' afterwards it is I. The first line after the header is row 1.
            Dim I As Int32 = 0
            ' Number of header columns, including titles this method does not recognise, such as a
            ' timestamp column. Every data row must split into exactly this many fields, or it is
            ' reported as an error row.
            Dim aColCount As Int32
            ' Added counts recipes created here, and Updated counts rows whose recipe already
            ' existed. A name that appears twice in the file is added on its first row and counted
            ' as updated on its second row, whose values are then written to the same recipe.
            Dim RecipesAdded As Int32 = 0
            Dim RecipesUpdated As Int32 = 0

            Dim strT As String = "? Recipes Imported Successfully"
            ' Comma-and-space separated list of failing row numbers, for example 2, 5. An empty
            ' string at the end is what selects the Success result.
            Dim strErrors As String = ""
            ' Holds the header line once it has been read; while it is still empty, the current
            ' line is treated as the header. An empty first line therefore becomes the header,
            ' yields no Recipe Name column and ends the import with the required-column error.
            Dim CRLF As String = ""
            Dim str As String
            Dim aCSVString() As String

            Dim objRecipe As ClassRecipe
            Dim RecipeName As String

            ' Scratch values for parsing Time Of Day To Execute; they are reassigned for every row
            ' that has that column.
            Dim ts As TimeSpan
            Dim aTOD() As String
            Dim Hours As Int32
            Dim Minutes As Int32
            Dim Seconds As Int32

            '   Timestamp   Recipe Name Recipe Type Recipe Active   Use Tag Value To Activate Recipe    Tag For Activate Recipe Tag For Execute  DB Provider  
            '   DB Server Name  Use Tag Value For DB Server Name    Tag For For DB Server Name  Database Name 
            '   Use Tag Value For Database Name TAg For Database Name   Table Name  Use Tag Value For Table Name 
            '   Tag For Table Name  Use WinNT Authentication    Trust Server Certificate    MySQL SSL Mode  Connect Timeout 
            '   Command Timeout  InfluxDB Version    InfluxDB Url    InfluxDB Bucket InfluxDB Org    InfluxDB Token  
            '   DB User Name    DB Password Query String    Use Tag Value For Query String  Tag For Query String  
            '   Tag Name Field  Tag Value Field    Execution Type  Execution Rate  Time Of Day To Execute  
            '   Use Tag Value For Confirmation  Tag For Confirmation    Timeout OEMCode    UseTagValueForErrors    
            '   TagForErrors    FloatDeadband   WriteAlwaysWithNoCheck  AllowDeleteWithoutOrderBy   SkipNullDBValues    
            '   KeepDBConnectionOpen    
            ', Mongodb Port, Cassandra port, PostgreSQL port, SQL Server Port, Oracle Port, Oracle use TNS Names file, oracle TNS Names folder, mysql Port, MariaDB Port, InfluxDB Port, Redshift Port, Use Stored Procedure

            Dim iRecipeName As Int32 = -1
            ' Each i-prefixed variable holds the zero-based position of its title in the header,
            ' or stays -1 when the header lacks that title. If a title occurs twice, the later
            ' position wins because the match loop overwrites the earlier one.
            Dim iRecipeType As Int32 = -1
            Dim iRecipeActive As Int32 = -1
            Dim iUseTagValueToActivateRecipe As Int32 = -1
            Dim iTagForActivateRecipe As Int32 = -1
            Dim iTagForExecute As Int32 = -1
            Dim iDBProvider As Int32 = -1
            Dim iDBServerName As Int32 = -1
            Dim iUseTagValueForDBServerName As Int32 = -1
            Dim iTagForDBServerName As Int32 = -1
            Dim iDatabaseName As Int32 = -1
            Dim iUseTagValueForDatabaseName As Int32 = -1
            Dim iTagForDatabaseName As Int32 = -1
            Dim iTableName As Int32 = -1
            Dim iUseTagValueForTableName As Int32 = -1
            Dim iTagForTableName As Int32 = -1
            Dim iUseWinNTAuthintication As Int32 = -1
            Dim iTrustServerCertificate As Integer = -1
            Dim iMySQLSSLMode As Int32 = -1
            Dim iConnectTimeout As Int32 = -1
            Dim iCommandTimeout As Int32 = -1
            Dim iInfluxDBVersion As Int32 = -1
            Dim iInfluxDBUrl As Int32 = -1
            Dim iInfluxDBBucket As Int32 = -1
            Dim iInfluxDBOrg As Int32 = -1
            Dim iInfluxDBToken As Int32 = -1
            Dim iDBUserName As Int32 = -1
            Dim iDBPassword As Int32 = -1
            Dim iQueryString As Int32 = -1
            Dim iUseTagValueForQueryString As Int32 = -1
            Dim iTagForQueryString As Int32 = -1
            Dim iTagNameField As Int32 = -1
            Dim iTagValueField As Int32 = -1
            Dim iExecutionType As Int32 = -1
            Dim iExecutionRate As Int32 = -1
            Dim iTimeOfDayToExecute As Int32 = -1
            Dim iUseTagValueForConfirmation As Int32 = -1
            Dim iTagForConfirmation As Int32 = -1
            Dim iTimeout As Int32 = -1
            Dim iOEMCode As Int32 = -1
            Dim iUseTagValueForErrors As Int32 = -1
            Dim iTagForErrors As Int32 = -1
            Dim iFloatDeadband As Int32 = -1
            Dim iWriteAlwaysWithNoCheck As Int32 = -1
            Dim iAllowDeleteWithoutOrderBy As Int32 = -1
            Dim iSkipNullDBValues As Int32 = -1
            Dim iKeepDBConnectionOpen As Int32 = -1
            Dim iMongoDBPort As Int32 = -1
            Dim iCassandraPort As Int32 = -1
            Dim iPostgreSQLPort As Int32 = -1
            Dim iSQLServerPort As Int32 = -1
            Dim iOraclePort As Int32 = -1
            Dim iOracleUseTNSNamesFile As Int32 = -1
            Dim iOracleTNSNamesFolder As Int32 = -1
            Dim imySQLPort As Int32 = -1
            Dim iMariaDBPort As Int32 = -1
            Dim iInfluxDBPort As Int32 = -1
            Dim iRedshiftPort As Int32 = -1
            Dim iUseStoredProcedure As Int32 = -1
            Dim iUrl As Int32 = -1
            Dim iSecretKey As Int32 = -1
            Dim iEnableSSL As Int32 = -1
            Dim iSSLCertificate As Int32 = -1
            Dim iSSLKey As Int32 = -1
            Dim iAmazonRegion As Int32 = -1
            Dim iCluster As Int32 = -1
            Dim iAccessKey As Int32 = -1
            Dim iMongoDBSrv As Int32 = -1

            ' Each p-prefixed variable is the slot in ParamValue, and the matching entry in
            ' aParameter, for one recognised column, or -1 when the column is absent. The slot
            ' order is fixed by the order of the If blocks below, not by header order, so the i
            ' and p numbers for one setting usually differ.
            Dim pName As Int32 = -1
            Dim pRecipeType As Int32 = -1
            Dim pRecipeActive As Int32 = -1
            Dim pUseTagValueToActivateRecipe As Int32 = -1
            Dim pTagForActivateRecipe As Int32 = -1
            Dim pTagForExecute As Int32 = -1
            Dim pDBProvider As Int32 = -1
            Dim pDBServerName As Int32 = -1
            Dim pUseTagValueForDBServerName As Int32 = -1
            Dim pTagForDBServerName As Int32 = -1
            Dim pDatabaseName As Int32 = -1
            Dim pUseTagValueForDatabaseName As Int32 = -1
            Dim pTagForDatabaseName As Int32 = -1
            Dim pTableName As Int32 = -1
            Dim pUseTagValueForTableName As Int32 = -1
            Dim pTagForTableName As Int32 = -1
            Dim pUseWinNTAuthentication As Int32 = -1
            Dim pTrustServerCertificate As Int32 = -1
            Dim pMySQLSSLMode As Int32 = -1
            Dim pConnectTimeout As Int32 = -1
            Dim pCommandTimeout As Int32 = -1
            Dim pInfluxDBVersion As Int32 = -1
            Dim pInfluxDBUrl As Int32 = -1
            Dim pInfluxDBBucket As Int32 = -1
            Dim pInfluxDBOrg As Int32 = -1
            Dim pInfluxDBToken As Int32 = -1
            Dim pDBUserName As Int32 = -1
            Dim pDBPassword As Int32 = -1
            Dim pQueryString As Int32 = -1
            Dim pUseTagValueForQueryString As Int32 = -1
            Dim pTagForQueryString As Int32 = -1
            Dim pTagNameField As Int32 = -1
            Dim pTagValueField As Int32 = -1
            Dim pExecutionType As Int32 = -1
            Dim pExecutionRate As Int32 = -1
            Dim pTimeOfDayToExecute As Int32 = -1
            Dim pUseTagValueForConfirmation As Int32 = -1
            Dim pTagForConfirmation As Int32 = -1
            Dim pTimeout As Int32 = -1
            Dim pOEMCode As Int32 = -1
            Dim pUseTagValueForErrors As Int32 = -1
            Dim pTagForErrors As Int32 = -1
            Dim pFloatDeadband As Int32 = -1
            Dim pWriteAlwaysWithNoCheck As Int32 = -1
            Dim pAllowDeleteWithoutOrderBy As Int32 = -1
            Dim pSkipNullDBValues As Int32 = -1
            Dim pKeepDBConnectionOpen As Int32 = -1
            Dim pMongoDBPort As Int32 = -1
            Dim pCassandraPort As Int32 = -1
            Dim pPostgreSQLPort As Int32 = -1
            Dim pSQLServerPort As Int32 = -1
            Dim pOraclePort As Int32 = -1
            Dim pOracleUseTNSNamesFile As Int32 = -1
            Dim pOracleTNSNamesFolder As Int32 = -1
            Dim pmySQLPort As Int32 = -1
            Dim pMariaDBPort As Int32 = -1
            Dim pInfluxDBPort As Int32 = -1
            Dim pRedshiftPort As Int32 = -1
            Dim pUseStoredProcedure As Int32 = -1
            Dim pUrl As Int32 = -1
            Dim pSecretKey As Int32 = -1
            Dim pAmazonRegion As Int32 = -1
            Dim pCluster As Int32 = -1
            Dim pAccessKey As Int32 = -1
            Dim pMongoDBSrv As Int32 = -1
            Dim pEnableSSL As Int32 = -1
            Dim pSSLCertificate As Int32 = -1
            Dim pSSLKey As Int32 = -1

            ' Position of the title being examined while the header is matched.
            Dim n As Int32
            ' aParameter and ParamValue are parallel: aParameter(x) names the recipe setting whose
            ' value is stored in ParamValue(x). Both are built once from the header and then
            ' reused for every data row.
            Dim aParameter As New List(Of String)
            Dim ParamValue() As Object = {}
            ' Next free slot while the parameter list is built. Once the header is processed it
            ' equals the number of recognised columns and the length of ParamValue.
            Dim MaxParams As Int32 = 0

            ' Requires at least two lines, a header and one data line. With zero or one line
            ' nothing is parsed, and the method falls through to a Success result reporting 0
            ' added and 0 updated.
            If RecipeStrings.GetLength(0) - 1 > 0 Then

                Dim j As Int32
                Dim k As Int32
                Dim strstr As String
                Dim bStopCopying As Boolean

                ' c counts quote characters seen in a quoted field, the opening one included.
                ' bSkipNext drops the second quote of a doubled pair, so two quotes in a row
                ' inside a quoted value become a single quote.
                Dim c As Integer
                Dim bSkipNext As Boolean
                Dim Delimiter As String = "," 'always string for get rid of annoying warning message 
                ' Every line passes through this loop. The CRLF test below sends the first line to
                ' header handling and all later lines to row parsing.
                For Each str In RecipeStrings
                    If CRLF = "" Then
                        CRLF = str
                        ' The delimiter is the character directly after the 11-character title
                        ' Recipe Name. Example: in "Timestamp,Recipe Name,Recipe Type" the title
                        ' starts at index 10, so the character at index 21 is taken and the
                        ' delimiter is a comma. A tab-separated header gives a tab. If the title
                        ' ends the line, the comma default stays.
                        If CRLF.IndexOf("Recipe Name") >= 0 Then
                            If CRLF.Length > CRLF.IndexOf("Recipe Name") + 11 Then Delimiter = CRLF.Substring(CRLF.IndexOf("Recipe Name") + 11, 1)
                        End If
                        'separate into columns to get column parameters
                        aCSVString = str.Split(Delimiter)

                        ' The header is split without quote handling, so a title containing the
                        ' delimiter would be cut in two. The number of pieces becomes aColCount.
                        aColCount = aCSVString.GetLength(0)
                        n = -1
                        ' Each title is trimmed and compared with the known titles. Unmatched
                        ' titles are ignored but still occupy a position, so every later title's
                        ' index stays aligned with the data fields.
                        For Each strstr In aCSVString
                            n += 1
                            strstr = strstr.Trim
                            If strstr = "Recipe Name" Then iRecipeName = n
                            If strstr = "Recipe Type" Then iRecipeType = n
                            If strstr = "Recipe Active" Then iRecipeActive = n
                            If strstr = "Use Tag Value To Activate Recipe" Then iUseTagValueToActivateRecipe = n
                            If strstr = "Tag For Activate Recipe" Then iTagForActivateRecipe = n
                            If strstr = "Tag For Execute" Then iTagForExecute = n
                            If strstr = "DB Provider" Then iDBProvider = n
                            If strstr = "DB Server Name" Then iDBServerName = n
                            If strstr = "Use Tag Value For DB Server Name" Then iUseTagValueForDBServerName = n
                            If strstr = "Tag For For DB Server Name" Then iTagForDBServerName = n
                            If strstr = "Database Name" Then iDatabaseName = n
                            If strstr = "Use Tag Value For Database Name" Then iUseTagValueForDatabaseName = n
                            If strstr = "Tag For Database Name" Then iTagForDatabaseName = n
                            If strstr = "Table Name" Then iTableName = n
                            If strstr = "Use Tag Value For Table Name" Then iUseTagValueForTableName = n
                            If strstr = "Tag For Table Name" Then iTagForTableName = n
                            If strstr = "Use WinNT Authentication" Then iUseWinNTAuthintication = n
                            If strstr = "Trust Server Certificate" Then iTrustServerCertificate = n
                            If strstr = "MySQL SSL Mode" Then iMySQLSSLMode = n
                            If strstr = "Connect Timeout" Then iConnectTimeout = n
                            If strstr = "Command Timeout" Then iCommandTimeout = n
                            If strstr = "InfluxDB Version" Then iInfluxDBVersion = n
                            If strstr = "InfluxDB Url" Then iInfluxDBUrl = n
                            If strstr = "InfluxDB Bucket" Then iInfluxDBBucket = n
                            If strstr = "InfluxDB Org" Then iInfluxDBOrg = n
                            If strstr = "InfluxDB Token" Then iInfluxDBToken = n
                            If strstr = "DB User Name" Then iDBUserName = n
                            If strstr = "DB Password" Then iDBPassword = n
                            If strstr = "Query String" Then iQueryString = n
                            If strstr = "Use Tag Value For Query String" Then iUseTagValueForQueryString = n
                            If strstr = "Tag For Query String" Then iTagForQueryString = n
                            If strstr = "Tag Name Field" Then iTagNameField = n
                            If strstr = "Tag Value Field" Then iTagValueField = n
                            If strstr = "Execution Type" Then iExecutionType = n
                            If strstr = "Execution Rate" Then iExecutionRate = n
                            If strstr = "Time Of Day To Execute" Then iTimeOfDayToExecute = n
                            If strstr = "Use Tag Value For Confirmation" Then iUseTagValueForConfirmation = n
                            If strstr = "Tag For Confirmation" Then iTagForConfirmation = n
                            If strstr = "Timeout" Then iTimeout = n
                            ' A few settings accept two spellings of their title. Either spelling
                            ' sets the same index, and if both appear, the later column wins.
                            If strstr = "OEMCode" Or strstr = "OEM Code" Then iOEMCode = n
                            If strstr = "UseTagValueForErrors" Or strstr = "Use Tag Value For Errors" Then iUseTagValueForErrors = n
                            If strstr = "TagForErrors" Or strstr = "Tag For Errors" Then iTagForErrors = n
                            If strstr = "Float Deadband" Or strstr = "Deadband" Then iFloatDeadband = n
                            If strstr = "Write Always With No Check" Then iWriteAlwaysWithNoCheck = n
                            If strstr = "Allow Delete Without Order By" Then iAllowDeleteWithoutOrderBy = n
                            If strstr = "Skip Null DB Values" Then iSkipNullDBValues = n
                            If strstr = "Keep DB Connection Open" Then iKeepDBConnectionOpen = n
                            If strstr = "Url" Then iUrl = n
                            If strstr = "Secret Key" Then iSecretKey = n
                            If strstr = "Enable SSL" Then iEnableSSL = n
                            If strstr = "SSL Certificate" Then iSSLCertificate = n
                            If strstr = "SSL Key" Then iSSLKey = n
                            If strstr = "Amazon Region" Then iAmazonRegion = n
                            If strstr = "MongoDB Srv" Then iMongoDBSrv = n
                            If strstr = "Cluster" Then iCluster = n
                            If strstr = "Access Key" Then iAccessKey = n
                            If strstr = "MongoDB Port" Then iMongoDBPort = n
                            If strstr = "Cassandra Port" Then iCassandraPort = n
                            If strstr = "PostgreSQL Port" Then iPostgreSQLPort = n
                            If strstr = "SQL Server Port" Then iSQLServerPort = n
                            If strstr = "Oracle Port" Then iOraclePort = n
                            If strstr = "Oracle Use TNS Names File" Then iOracleUseTNSNamesFile = n
                            If strstr = "Oracle TNS Names Folder" Then iOracleTNSNamesFolder = n
                            If strstr = "mySQL Port" Then imySQLPort = n
                            If strstr = "MariaDB Port" Then iMariaDBPort = n
                            If strstr = "InfluxDB Port" Then iInfluxDBPort = n
                            If strstr = "Redshift Port" Then iRedshiftPort = n

                            If strstr = "Use Stored Procedure" Then iUseStoredProcedure = n
                        Next
                        ' Recipe Name is required because it is the key used to find or create
                        ' each recipe. Without it the method returns at once and no data row is
                        ' read.
                        If iRecipeName < 0 Then
                            aRetStr(0) = "Error"
                            aRetStr(1) = "No Recipes were imported.  Recipes Name column is required"
                            Return aRetStr
                        End If

                        ' Each recognised column appends its parameter name, regrows ParamValue to
                        ' MaxParams + 1 elements, records the new slot in its p variable and
                        ' advances MaxParams. ReDim without Preserve discards contents, but the
                        ' array holds no values yet. Example: the header "Recipe Name,DB
                        ' Provider,Recipe Type" puts Name in slot 0, RecipeType in slot 1 and
                        ' DBProvider in slot 2.
                        If iRecipeName > -1 Then
                            aParameter.Add("Name")
                            ReDim ParamValue(MaxParams)
                            pName = MaxParams
                            MaxParams += 1
                        End If
                        If iRecipeType > -1 Then
                            aParameter.Add("RecipeType")
                            ReDim ParamValue(MaxParams)
                            pRecipeType = MaxParams
                            MaxParams += 1
                        End If
                        If iRecipeActive > -1 Then
                            aParameter.Add("RecipeActive")
                            ReDim ParamValue(MaxParams)
                            pRecipeActive = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueToActivateRecipe > -1 Then
                            aParameter.Add("UseTagValueToActivateRecipe")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueToActivateRecipe = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForActivateRecipe > -1 Then
                            aParameter.Add("TagForActivateRecipe")
                            ReDim ParamValue(MaxParams)
                            pTagForActivateRecipe = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForExecute > -1 Then
                            aParameter.Add("TagForExecute")
                            ReDim ParamValue(MaxParams)
                            pTagForExecute = MaxParams
                            MaxParams += 1
                        End If
                        If iDBProvider > -1 Then
                            aParameter.Add("DBProvider")
                            ReDim ParamValue(MaxParams)
                            pDBProvider = MaxParams
                            MaxParams += 1
                        End If
                        If iDBServerName > -1 Then
                            aParameter.Add("DBServerName")
                            ReDim ParamValue(MaxParams)
                            pDBServerName = MaxParams
                            MaxParams += 1
                        End If
                        If iDatabaseName > -1 Then
                            aParameter.Add("DatabaseName")
                            ReDim ParamValue(MaxParams)
                            pDatabaseName = MaxParams
                            MaxParams += 1
                        End If
                        If iTableName > -1 Then
                            aParameter.Add("TableName")
                            ReDim ParamValue(MaxParams)
                            pTableName = MaxParams
                            MaxParams += 1
                        End If
                        If iUseWinNTAuthintication > -1 Then
                            aParameter.Add("UseWinNTAuthentication")
                            ReDim ParamValue(MaxParams)
                            pUseWinNTAuthentication = MaxParams
                            MaxParams += 1
                        End If
                        If iTrustServerCertificate > -1 Then
                            aParameter.Add("TrustServerCertificate")
                            ReDim ParamValue(MaxParams)
                            pTrustServerCertificate = MaxParams
                            MaxParams += 1
                        End If
                        If iMySQLSSLMode > -1 Then
                            aParameter.Add("MySQLSSLMode")
                            ReDim ParamValue(MaxParams)
                            pMySQLSSLMode = MaxParams
                            MaxParams += 1
                        End If
                        If iConnectTimeout > -1 Then
                            aParameter.Add("ConnectTimeout")
                            ReDim ParamValue(MaxParams)
                            pConnectTimeout = MaxParams
                            MaxParams += 1
                        End If
                        If iCommandTimeout > -1 Then
                            aParameter.Add("CommandTimeout")
                            ReDim ParamValue(MaxParams)
                            pCommandTimeout = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBVersion > -1 Then
                            aParameter.Add("InfluxDBVersion")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBVersion = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBUrl > -1 Then
                            aParameter.Add("InfluxDBUrl")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBUrl = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBBucket > -1 Then
                            aParameter.Add("InfluxDBBucket")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBBucket = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBOrg > -1 Then
                            aParameter.Add("InfluxDBOrg")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBOrg = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBToken > -1 Then
                            aParameter.Add("InfluxDBToken")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBToken = MaxParams
                            MaxParams += 1
                        End If
                        If iDBUserName > -1 Then
                            aParameter.Add("DBUserName")
                            ReDim ParamValue(MaxParams)
                            pDBUserName = MaxParams
                            MaxParams += 1
                        End If
                        If iDBPassword > -1 Then
                            aParameter.Add("DBPassword")
                            ReDim ParamValue(MaxParams)
                            pDBPassword = MaxParams
                            MaxParams += 1
                        End If
                        ' The tag-based server, database and table settings take slots after
                        ' DBPassword rather than next to their own columns. Because slots follow
                        ' these blocks, names and values stay paired even though the order differs
                        ' from the header.
                        If iUseTagValueForDBServerName > -1 Then
                            aParameter.Add("UseTagValueForDBServerName")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForDBServerName = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForDBServerName > -1 Then
                            aParameter.Add("TagForDBServerName")
                            ReDim ParamValue(MaxParams)
                            pTagForDBServerName = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueForDatabaseName > -1 Then
                            aParameter.Add("UseTagValueForDatabaseName")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForDatabaseName = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForDatabaseName > -1 Then
                            aParameter.Add("TagForDatabaseName")
                            ReDim ParamValue(MaxParams)
                            pTagForDatabaseName = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueForTableName > -1 Then
                            aParameter.Add("UseTagValueForTableName")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForTableName = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForTableName > -1 Then
                            aParameter.Add("TagForTableName")
                            ReDim ParamValue(MaxParams)
                            pTagForTableName = MaxParams
                            MaxParams += 1
                        End If
                        If iQueryString > -1 Then
                            aParameter.Add("QueryString")
                            ReDim ParamValue(MaxParams)
                            pQueryString = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueForQueryString > -1 Then
                            aParameter.Add("UseTagValueForQueryString")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForQueryString = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForQueryString > -1 Then
                            aParameter.Add("TagForQueryString")
                            ReDim ParamValue(MaxParams)
                            pTagForQueryString = MaxParams
                            MaxParams += 1
                        End If
                        If iTagNameField > -1 Then
                            aParameter.Add("TagNameField")
                            ReDim ParamValue(MaxParams)
                            pTagNameField = MaxParams
                            MaxParams += 1
                        End If
                        If iTagValueField > -1 Then
                            aParameter.Add("TagValueField")
                            ReDim ParamValue(MaxParams)
                            pTagValueField = MaxParams
                            MaxParams += 1
                        End If
                        If iExecutionType > -1 Then
                            aParameter.Add("ExecutionType")
                            ReDim ParamValue(MaxParams)
                            pExecutionType = MaxParams
                            MaxParams += 1
                        End If
                        If iExecutionRate > -1 Then
                            aParameter.Add("ExecutionRate")
                            ReDim ParamValue(MaxParams)
                            pExecutionRate = MaxParams
                            MaxParams += 1
                        End If
                        If iTimeOfDayToExecute > -1 Then
                            aParameter.Add("TimeOfDayToExecute")
                            ReDim ParamValue(MaxParams)
                            pTimeOfDayToExecute = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueForConfirmation > -1 Then
                            aParameter.Add("UseTagValueForConfirmation")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForConfirmation = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForConfirmation > -1 Then
                            aParameter.Add("TagForConfirmation")
                            ReDim ParamValue(MaxParams)
                            pTagForConfirmation = MaxParams
                            MaxParams += 1
                        End If
                        If iTimeout > -1 Then
                            aParameter.Add("Timeout")
                            ReDim ParamValue(MaxParams)
                            pTimeout = MaxParams
                            MaxParams += 1
                        End If
                        If iOEMCode > -1 Then
                            aParameter.Add("OEMCode")
                            ReDim ParamValue(MaxParams)
                            pOEMCode = MaxParams
                            MaxParams += 1
                        End If
                        If iUseTagValueForErrors > -1 Then
                            aParameter.Add("UseTagValueForErrors")
                            ReDim ParamValue(MaxParams)
                            pUseTagValueForErrors = MaxParams
                            MaxParams += 1
                        End If
                        If iTagForErrors > -1 Then
                            aParameter.Add("TagForErrors")
                            ReDim ParamValue(MaxParams)
                            pTagForErrors = MaxParams
                            MaxParams += 1
                        End If
                        If iFloatDeadband > -1 Then
                            aParameter.Add("FloatDeadband")
                            ReDim ParamValue(MaxParams)
                            pFloatDeadband = MaxParams
                            MaxParams += 1
                        End If
                        If iWriteAlwaysWithNoCheck > -1 Then
                            aParameter.Add("WriteAlwaysWithNoCheck")
                            ReDim ParamValue(MaxParams)
                            pWriteAlwaysWithNoCheck = MaxParams
                            MaxParams += 1
                        End If
                        If iAllowDeleteWithoutOrderBy > -1 Then
                            aParameter.Add("AllowDeleteWithoutOrderBy")
                            ReDim ParamValue(MaxParams)
                            pAllowDeleteWithoutOrderBy = MaxParams
                            MaxParams += 1
                        End If
                        If iSkipNullDBValues > -1 Then
                            aParameter.Add("SkipNullDBValues")
                            ReDim ParamValue(MaxParams)
                            pSkipNullDBValues = MaxParams
                            MaxParams += 1
                        End If
                        If iKeepDBConnectionOpen > -1 Then
                            aParameter.Add("KeepDBConnectionOpen")
                            ReDim ParamValue(MaxParams)
                            pKeepDBConnectionOpen = MaxParams
                            MaxParams += 1
                        End If
                        If iMongoDBPort > -1 Then
                            aParameter.Add("MongoDBPort")
                            ReDim ParamValue(MaxParams)
                            pMongoDBPort = MaxParams
                            MaxParams += 1
                        End If
                        If iCassandraPort > -1 Then
                            aParameter.Add("CassandraPort")
                            ReDim ParamValue(MaxParams)
                            pCassandraPort = MaxParams
                            MaxParams += 1
                        End If
                        If iPostgreSQLPort > -1 Then
                            aParameter.Add("PostgreSQLPort")
                            ReDim ParamValue(MaxParams)
                            pPostgreSQLPort = MaxParams
                            MaxParams += 1
                        End If
                        If iSQLServerPort > -1 Then
                            aParameter.Add("SQLServerPort")
                            ReDim ParamValue(MaxParams)
                            pSQLServerPort = MaxParams
                            MaxParams += 1
                        End If
                        If iOraclePort > -1 Then
                            aParameter.Add("OraclePort")
                            ReDim ParamValue(MaxParams)
                            pOraclePort = MaxParams
                            MaxParams += 1
                        End If
                        If iOracleUseTNSNamesFile > -1 Then
                            aParameter.Add("OracleUseTNSNamesFile")
                            ReDim ParamValue(MaxParams)
                            pOracleUseTNSNamesFile = MaxParams
                            MaxParams += 1
                        End If
                        If iOracleTNSNamesFolder > -1 Then
                            aParameter.Add("OracleTNSNamesFolder")
                            ReDim ParamValue(MaxParams)
                            pOracleTNSNamesFolder = MaxParams
                            MaxParams += 1
                        End If
                        If imySQLPort > -1 Then
                            aParameter.Add("mySQLPort")
                            ReDim ParamValue(MaxParams)
                            pmySQLPort = MaxParams
                            MaxParams += 1
                        End If
                        If iMariaDBPort > -1 Then
                            aParameter.Add("MariaDBPort")
                            ReDim ParamValue(MaxParams)
                            pMariaDBPort = MaxParams
                            MaxParams += 1
                        End If
                        If iInfluxDBPort > -1 Then
                            aParameter.Add("InfluxDBPort")
                            ReDim ParamValue(MaxParams)
                            pInfluxDBPort = MaxParams
                            MaxParams += 1
                        End If
                        If iRedshiftPort > -1 Then
                            aParameter.Add("RedshiftPort")
                            ReDim ParamValue(MaxParams)
                            pRedshiftPort = MaxParams
                            MaxParams += 1
                        End If
                        If iUseStoredProcedure > -1 Then
                            aParameter.Add("UseStoredProcedure")
                            ReDim ParamValue(MaxParams)
                            pUseStoredProcedure = MaxParams
                            MaxParams += 1
                        End If
                        ' The connection extras from Url through MongoDBSrv take the last slots
                        ' when their columns are present, so adding a new setting here only
                        ' extends the arrays at the end.
                        If iUrl > -1 Then
                            aParameter.Add("Url")
                            ReDim ParamValue(MaxParams)
                            pUrl = MaxParams
                            MaxParams += 1
                        End If
                        If iSecretKey > -1 Then
                            aParameter.Add("SecretKey")
                            ReDim ParamValue(MaxParams)
                            pSecretKey = MaxParams
                            MaxParams += 1
                        End If
                        If iEnableSSL > -1 Then
                            aParameter.Add("EnableSSL")
                            ReDim ParamValue(MaxParams)
                            pEnableSSL = MaxParams
                            MaxParams += 1
                        End If
                        If iSSLCertificate > -1 Then
                            aParameter.Add("SSLCertificate")
                            ReDim ParamValue(MaxParams)
                            pSSLCertificate = MaxParams
                            MaxParams += 1
                        End If
                        If iSSLKey > -1 Then
                            aParameter.Add("SSLKey")
                            ReDim ParamValue(MaxParams)
                            pSSLKey = MaxParams
                            MaxParams += 1
                        End If
                        If iAmazonRegion > -1 Then
                            aParameter.Add("AmazonRegion")
                            ReDim ParamValue(MaxParams)
                            pAmazonRegion = MaxParams
                            MaxParams += 1
                        End If
                        If iCluster > -1 Then
                            aParameter.Add("Cluster")
                            ReDim ParamValue(MaxParams)
                            pCluster = MaxParams
                            MaxParams += 1
                        End If
                        If iAccessKey > -1 Then
                            aParameter.Add("AccessKey")
                            ReDim ParamValue(MaxParams)
                            pAccessKey = MaxParams
                            MaxParams += 1
                        End If
                        If iMongoDBSrv > -1 Then
                            aParameter.Add("MongoDBSrv")
                            ReDim ParamValue(MaxParams)
                            pMongoDBSrv = MaxParams
                            MaxParams += 1
                        End If
                    Else
                        ' Data line: aCSVString is rebuilt from empty for each line and grows by
                        ' one element per field found. Every field is trimmed when stored, so
                        ' spaces next to a delimiter, or just inside a field's quotes, are not
                        ' kept.
                        aCSVString = {}
                        Dim intStrLength As Int32 = str.Length
                        Dim sColString As String = ""
                        ' separate the row into columns
                        If intStrLength > 0 Then
                            ' An empty line skips parsing and leaves zero fields, so the
                            ' column-count check reports it as an error row. This includes a blank
                            ' line left by a final line break.
                            bStopCopying = False
                            Try
                                ' j walks the line once. The quoted-field branch below moves j
                                ' past the whole field, and VB applies that change to the For
                                ' loop, so characters scanned there are not visited again.
                                For j = 0 To intStrLength - 1
                                    ' And binds tighter than Or, so this test fires on any
                                    ' delimiter. It also fires on a quote in the very first
                                    ' position, which opens a quoted first field.
                                    If str(j) = Delimiter Or j = 0 And str(j) = """"c Then  ' found a comma - we're at the end of a column
                                        ' At a delimiter past position 0, the text gathered since
                                        ' the previous boundary becomes a field, even when it is
                                        ' empty. For example, a,,b yields a, an empty field and b.
                                        If j > 0 And bStopCopying = False Then  ' if we have accumulated data then resize the array and copy the data
                                            ReDim Preserve aCSVString(aCSVString.GetLength(0))
                                            aCSVString(aCSVString.GetLength(0) - 1) = sColString.Trim
                                            sColString = ""
                                        End If
                                        bStopCopying = False
                                        sColString = ""
                                        ' A quoted field is only looked for when at least two more
                                        ' characters follow. Otherwise the Else below handles a
                                        ' delimiter at the end of the line.
                                        If j + 2 < intStrLength Then
                                            ' Enters the quoted scan when a quote directly follows
                                            ' the delimiter, or at position 0. j then moves to the
                                            ' first character inside the quotes: one step on from
                                            ' a leading quote, or two steps on from a delimiter.
                                            If j > 0 And str(j + 1) = """"c Or j = 0 Then
                                                If j = 0 Then
                                                    j = j + 1
                                                Else
                                                    j = j + 2
                                                End If
                                                c = 1
                                                bSkipNext = False
                                                ' Copies characters into sColString up to the
                                                ' closing quote. Example line: quote, a, quote,
                                                ' quote, comma, b, quote, comma, x. The first
                                                ' doubled quote makes c 2, so one quote is copied.
                                                ' The second makes c 3; a comma follows, but c is
                                                ' odd, so the comma is kept. The quote before the
                                                ' last comma makes c 4 and ends the field. Result:
                                                ' a, quote, comma, b, then x.
                                                For k = j To intStrLength - 1  ' we're in the first quote loop through and look for the end of the text 
                                                    If str(k) = """"c Then c = c + 1 ' keep track of how many quotes we've seen
                                                    If str(k) = """"c Then
                                                        ' A quote in the last position closes the field, and
                                                        ' the field is stored here because no delimiter
                                                        ' follows to store it.
                                                        If k = intStrLength - 1 Then  ' we found a closing quote at the end of the row
                                                            'found a quote at the end - resize the array and copy the data 
                                                            ReDim Preserve aCSVString(aCSVString.GetLength(0))
                                                            aCSVString(aCSVString.GetLength(0) - 1) = sColString.Trim
                                                            sColString = ""
                                                            j = k
                                                            Exit For
                                                        ElseIf str(k + 1) = Delimiter And c Mod 2 = 0 Then ' closing quote followed by a delimiter
                                                            ' The scan stops on the closing quote. The outer
                                                            ' loop then advances to the delimiter, whose step
                                                            ' above stores this field.
                                                            j = k
                                                            Exit For
                                                        End If
                                                    End If
                                                    ' The second quote of a doubled pair is counted in c
                                                    ' above but is not copied into the value.
                                                    If bSkipNext = True Then bSkipNext = False : Continue For

                                                    sColString = sColString & str(k)
                                                    Try
                                                        ' Because And evaluates both operands, str(k + 1) is
                                                        ' read even when str(k) is not a quote. On the last
                                                        ' character that read goes past the end and lands in
                                                        ' the Catch below. This is how a quoted field left
                                                        ' open at the end of the line gets its row recorded.
                                                        If str(k) = """"c And str(k + 1) = """"c Then
                                                            bSkipNext = True
                                                        End If
                                                    Catch ex As Exception
                                                        If strErrors = "" Then strErrors &= (I + 1).ToString Else strErrors &= ", " & (I + 1).ToString
                                                        bSkipNext = True

                                                    End Try
                                                Next
                                                ' If the scan ran off the end without an Exit For, k
                                                ' is past the last index. Setting j to the last
                                                ' index ends the outer loop at its Next, and the
                                                ' final flush below stores the gathered text.
                                                If k >= intStrLength - 1 Then j = intStrLength - 1

                                            End If
                                        Else
                                            ' A delimiter in the last position reaches here with
                                            ' nothing gathered. The empty final field is added
                                            ' only when it brings the count to exactly aColCount.
                                            ' For example, R1,SQL, under a three-column header
                                            ' gives R1, SQL and an empty third field.
                                            If j = intStrLength - 1 AndAlso sColString.Length = 0 AndAlso aCSVString.GetLength(0) = aColCount - 1 Then
                                                If str(j) = Delimiter Then
                                                    'if the last character is a delimiter and we've completed all other columns then add an empty last column
                                                    ReDim Preserve aCSVString(aCSVString.GetLength(0))
                                                    aCSVString(aCSVString.GetLength(0) - 1) = sColString.Trim
                                                    sColString = ""
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' For characters inside the line, a quote directly before
                                        ' or after a delimiter is treated as a field's boundary
                                        ' quote and dropped. Everything else, including a quote in
                                        ' mid-field, is appended.
                                        If j > 0 And j < intStrLength - 1 Then
                                            If (str(j - 1) = Delimiter Or str(j + 1) = Delimiter) And str(j) = """"c Then

                                            Else
                                                sColString = sColString & str(j) ' accumulate data into column string 

                                            End If
                                        Else
                                            ' In the last position a quote is dropped; any other
                                            ' first or last character is kept.
                                            If str(j) = """"c Then

                                            Else
                                                sColString = sColString & str(j) ' accumulate data into column string 
                                            End If
                                        End If
                                    End If
                                Next
                                ' Stores the final field, which has no delimiter after it. An
                                ' empty final field is not stored here; the trailing-delimiter
                                ' case above covers that.
                                If sColString.Length > 0 Then
                                    ReDim Preserve aCSVString(aCSVString.GetLength(0))
                                    aCSVString(aCSVString.GetLength(0) - 1) = sColString.Trim
                                    sColString = ""
                                End If
                            Catch ex As Exception
                                ' Any other parsing failure records the row. The column-count
                                ' check below still runs on the fields gathered before the
                                ' failure.
                                If strErrors = "" Then strErrors &= (I + 1).ToString Else strErrors &= ", " & (I + 1).ToString

                            End Try
                        End If

                        Dim c1 As Int32 = aCSVString.GetLength(0)
                        I += 1
                        If c1 <> aColCount Then
                            If strErrors = "" Then strErrors &= I.ToString Else strErrors &= ", " & I.ToString
                        Else

                            ' The name field is the lookup key. It has been trimmed like every
                            ' field, so leading and trailing spaces are not part of the name.
                            RecipeName = aCSVString(iRecipeName)
                            objRecipe = Nothing
                            ' Records whether this row created the recipe, so the row is counted
                            ' once, as added rather than updated.
                            Dim bAdded As Boolean = False
                            'check if the recipe is in the database

                            Try
                                'check if the recipe is in the database i.e. is not a new recipe
                                objRecipe = Recipes.GetRecipe(RecipeName)
                            Catch ex As Exception
                                ' A lookup that throws is handled the same as a recipe that was
                                ' not found, so the row goes down the create path.
                                objRecipe = Nothing
                            End Try
                            If objRecipe Is Nothing Then
                                ' Creates the recipe under this name and then looks it up again.
                                ' Only a successful second lookup counts the recipe as added; if
                                ' the second lookup finds nothing, the row goes to the error
                                ' branch below.
                                SecureAddRecipe("", "", RecipeName, True, True)
                                objRecipe = Recipes.GetRecipe(RecipeName)
                                If objRecipe IsNot Nothing Then
                                    RecipesAdded += 1
                                    bAdded = True
                                End If
                            End If
                            'if we have objRecipe then   put the recipe into the database
                            If objRecipe Is Nothing Then
                                ' The recipe could be neither found nor created, so the row is
                                ' recorded and no values are written.
                                If strErrors = "" Then strErrors &= I.ToString Else strErrors &= ", " & I.ToString
                            Else

                                ' Every slot allocated from the header is refilled for each row,
                                ' so no value from an earlier row carries over. Most settings are
                                ' passed as raw trimmed text; only the rate, time-of-day, timeout
                                ' and deadband columns are converted.
                                If pName > -1 Then ParamValue(pName) = aCSVString(iRecipeName)
                                If pRecipeType > -1 Then ParamValue(pRecipeType) = aCSVString(iRecipeType)
                                If pRecipeActive > -1 Then ParamValue(pRecipeActive) = aCSVString(iRecipeActive)
                                If pUseTagValueToActivateRecipe > -1 Then ParamValue(pUseTagValueToActivateRecipe) = aCSVString(iUseTagValueToActivateRecipe)
                                If pTagForActivateRecipe > -1 Then ParamValue(pTagForActivateRecipe) = aCSVString(iTagForActivateRecipe)
                                If pTagForExecute > -1 Then ParamValue(pTagForExecute) = aCSVString(iTagForExecute)
                                If pDBProvider > -1 Then ParamValue(pDBProvider) = aCSVString(iDBProvider)
                                If pDBServerName > -1 Then ParamValue(pDBServerName) = aCSVString(iDBServerName)
                                If pUseTagValueForDBServerName > -1 Then ParamValue(pUseTagValueForDBServerName) = aCSVString(iUseTagValueForDBServerName)
                                If pTagForDBServerName > -1 Then ParamValue(pTagForDBServerName) = aCSVString(iTagForDBServerName)
                                If pDatabaseName > -1 Then ParamValue(pDatabaseName) = aCSVString(iDatabaseName)
                                If pUseTagValueForDatabaseName > -1 Then ParamValue(pUseTagValueForDatabaseName) = aCSVString(iUseTagValueForDatabaseName)
                                If pTagForDatabaseName > -1 Then ParamValue(pTagForDatabaseName) = aCSVString(iTagForDatabaseName)
                                If pTableName > -1 Then ParamValue(pTableName) = aCSVString(iTableName)
                                If pUseTagValueForTableName > -1 Then ParamValue(pUseTagValueForTableName) = aCSVString(iUseTagValueForTableName)
                                If pTagForTableName > -1 Then ParamValue(pTagForTableName) = aCSVString(iTagForTableName)
                                If pUseWinNTAuthentication > -1 Then ParamValue(pUseWinNTAuthentication) = aCSVString(iUseWinNTAuthintication)
                                If pTrustServerCertificate > -1 Then ParamValue(pTrustServerCertificate) = aCSVString(iTrustServerCertificate)
                                If pMySQLSSLMode > -1 Then ParamValue(pMySQLSSLMode) = aCSVString(iMySQLSSLMode)
                                If pConnectTimeout > -1 Then ParamValue(pConnectTimeout) = aCSVString(iConnectTimeout)
                                If pCommandTimeout > -1 Then ParamValue(pCommandTimeout) = aCSVString(iCommandTimeout)
                                If pInfluxDBVersion > -1 Then ParamValue(pInfluxDBVersion) = aCSVString(iInfluxDBVersion)
                                If pInfluxDBUrl > -1 Then ParamValue(pInfluxDBUrl) = aCSVString(iInfluxDBUrl)
                                If pInfluxDBBucket > -1 Then ParamValue(pInfluxDBBucket) = aCSVString(iInfluxDBBucket)
                                If pInfluxDBOrg > -1 Then ParamValue(pInfluxDBOrg) = aCSVString(iInfluxDBOrg)
                                If pInfluxDBToken > -1 Then ParamValue(pInfluxDBToken) = aCSVString(iInfluxDBToken)
                                If pDBUserName > -1 Then ParamValue(pDBUserName) = aCSVString(iDBUserName)
                                If pDBPassword > -1 Then ParamValue(pDBPassword) = aCSVString(iDBPassword)
                                If pQueryString > -1 Then ParamValue(pQueryString) = aCSVString(iQueryString)
                                If pUseTagValueForQueryString > -1 Then ParamValue(pUseTagValueForQueryString) = aCSVString(iUseTagValueForQueryString)
                                If pTagForQueryString > -1 Then ParamValue(pTagForQueryString) = aCSVString(iTagForQueryString)
                                If pTagNameField > -1 Then ParamValue(pTagNameField) = aCSVString(iTagNameField)
                                If pTagValueField > -1 Then ParamValue(pTagValueField) = aCSVString(iTagValueField)
                                If pExecutionType > -1 Then ParamValue(pExecutionType) = aCSVString(iExecutionType)
                                ' Converts the rate to Double. A value containing a dot is parsed
                                ' with en-US rules, so 2.5 means two and a half. A value without a
                                ' dot uses the current culture, so 5 becomes 5.0. Text that will
                                ' not convert, including an empty field, stores 60.0.
                                If pExecutionRate > -1 Then
                                    Try
                                        If aCSVString(iExecutionRate).GetType Is GetType(String) Then
                                            If aCSVString(iExecutionRate).Contains(".") Then
                                                Dim cultureInfo As IFormatProvider
                                                ' 1033 is the en-US locale identifier, and True
                                                ' allows that culture's user overrides.
                                                cultureInfo = New System.Globalization.CultureInfo(1033, True)
                                                ParamValue(pExecutionRate) = Convert.ToDouble(aCSVString(iExecutionRate), cultureInfo)
                                            Else
                                                ParamValue(pExecutionRate) = Convert.ToDouble(aCSVString(iExecutionRate))
                                            End If
                                        Else
                                            ParamValue(pExecutionRate) = Convert.ToDouble(aCSVString(iExecutionRate))
                                        End If
                                    Catch ex As Exception
                                        ParamValue(pExecutionRate) = 60.0
                                    End Try

                                End If
                                ' Time of day is read as hours, minutes and seconds separated by
                                ' colons, with missing parts counted as zero. For example, 14:30
                                ' gives 14:30:00 and 7 gives 07:00:00. There is no range check, so
                                ' 25:00 gives one day and one hour. A part that fails to convert,
                                ' including an empty field, gives zero.
                                If pTimeOfDayToExecute > -1 Then
                                    Try
                                        aTOD = aCSVString(iTimeOfDayToExecute).Split(":")
                                        Hours = 0
                                        Minutes = 0
                                        Seconds = 0
                                        If aTOD.GetLength(0) > 0 Then Hours = Convert.ToInt32(aTOD(0))
                                        If aTOD.GetLength(0) > 1 Then Minutes = Convert.ToInt32(aTOD(1))
                                        If aTOD.GetLength(0) > 2 Then Seconds = Convert.ToInt32(aTOD(2))
                                        ts = TimeSpan.FromHours(Hours)
                                        ts = ts.Add(TimeSpan.FromMinutes(Minutes))
                                        ts = ts.Add(TimeSpan.FromSeconds(Seconds))
                                    Catch ex As Exception
                                        ts = TimeSpan.FromHours(0)
                                    End Try
                                    ' Stored as a TimeSpan rather than as text. On failure the
                                    ' Catch has already set it to zero, so a value is stored for
                                    ' every row.
                                    ParamValue(pTimeOfDayToExecute) = ts
                                End If
                                If pUseTagValueForConfirmation > -1 Then ParamValue(pUseTagValueForConfirmation) = aCSVString(iUseTagValueForConfirmation)
                                If pTagForConfirmation > -1 Then ParamValue(pTagForConfirmation) = aCSVString(iTagForConfirmation)
                                ' Uses the same conversion as the rate: a dot means en-US parsing,
                                ' otherwise the current culture is used. Text that will not
                                ' convert stores 60.0.
                                If pTimeout > -1 Then
                                    Try
                                        If aCSVString(iTimeout).GetType Is GetType(String) Then  'convert to double
                                            If aCSVString(iTimeout).Contains(".") Then
                                                Dim cultureInfo As IFormatProvider
                                                cultureInfo = New System.Globalization.CultureInfo(1033, True)
                                                ParamValue(pTimeout) = Convert.ToDouble(aCSVString(iTimeout), cultureInfo)
                                            Else
                                                ParamValue(pTimeout) = Convert.ToDouble(aCSVString(iTimeout))
                                            End If
                                        Else
                                            ParamValue(pTimeout) = Convert.ToDouble(aCSVString(iTimeout))
                                        End If
                                    Catch ex As Exception
                                        ParamValue(pTimeout) = 60.0
                                    End Try
                                End If
                                If pOEMCode > -1 Then ParamValue(pOEMCode) = aCSVString(iOEMCode)
                                If pUseTagValueForErrors > -1 Then ParamValue(pUseTagValueForErrors) = aCSVString(iUseTagValueForErrors)
                                If pTagForErrors > -1 Then ParamValue(pTagForErrors) = aCSVString(iTagForErrors)

                                ' Uses the same conversion again; a deadband that will not convert
                                ' stores 0.01.
                                If pFloatDeadband > -1 Then
                                    Try
                                        If aCSVString(iFloatDeadband).GetType Is GetType(String) Then  'convert to double
                                            If aCSVString(iFloatDeadband).Contains(".") Then
                                                Dim cultureInfo As IFormatProvider
                                                cultureInfo = New System.Globalization.CultureInfo(1033, True)
                                                ParamValue(pFloatDeadband) = Convert.ToDouble(aCSVString(iFloatDeadband), cultureInfo)
                                            Else
                                                ParamValue(pFloatDeadband) = Convert.ToDouble(aCSVString(iFloatDeadband))
                                            End If
                                        Else
                                            ParamValue(pFloatDeadband) = Convert.ToDouble(aCSVString(iFloatDeadband))
                                        End If
                                    Catch ex As Exception
                                        ParamValue(pFloatDeadband) = 0.01
                                    End Try
                                End If
                                ' These flag columns are not converted here; the trimmed text from
                                ' the file is passed as it is.
                                If pWriteAlwaysWithNoCheck > -1 Then ParamValue(pWriteAlwaysWithNoCheck) = aCSVString(iWriteAlwaysWithNoCheck)
                                If pAllowDeleteWithoutOrderBy > -1 Then ParamValue(pAllowDeleteWithoutOrderBy) = aCSVString(iAllowDeleteWithoutOrderBy)
                                If pSkipNullDBValues > -1 Then ParamValue(pSkipNullDBValues) = aCSVString(iSkipNullDBValues)
                                If pKeepDBConnectionOpen > -1 Then ParamValue(pKeepDBConnectionOpen) = aCSVString(iKeepDBConnectionOpen)

                                ' Ports, TNS settings and the remaining connection columns are
                                ' likewise passed as text, with no validation in this method.
                                If pMongoDBPort > -1 Then ParamValue(pMongoDBPort) = aCSVString(iMongoDBPort)
                                If pCassandraPort > -1 Then ParamValue(pCassandraPort) = aCSVString(iCassandraPort)
                                If pPostgreSQLPort > -1 Then ParamValue(pPostgreSQLPort) = aCSVString(iPostgreSQLPort)
                                If pSQLServerPort > -1 Then ParamValue(pSQLServerPort) = aCSVString(iSQLServerPort)
                                If pOraclePort > -1 Then ParamValue(pOraclePort) = aCSVString(iOraclePort)
                                If pOracleUseTNSNamesFile > -1 Then ParamValue(pOracleUseTNSNamesFile) = aCSVString(iOracleUseTNSNamesFile)
                                If pOracleTNSNamesFolder > -1 Then ParamValue(pOracleTNSNamesFolder) = aCSVString(iOracleTNSNamesFolder)
                                If pmySQLPort > -1 Then ParamValue(pmySQLPort) = aCSVString(imySQLPort)
                                If pMariaDBPort > -1 Then ParamValue(pMariaDBPort) = aCSVString(iMariaDBPort)
                                If pInfluxDBPort > -1 Then ParamValue(pInfluxDBPort) = aCSVString(iInfluxDBPort)
                                If pRedshiftPort > -1 Then ParamValue(pRedshiftPort) = aCSVString(iRedshiftPort)
                                If pUseStoredProcedure > -1 Then ParamValue(pUseStoredProcedure) = aCSVString(iUseStoredProcedure)
                                If pUrl > -1 Then ParamValue(pUrl) = aCSVString(iUrl)
                                If pSecretKey > -1 Then ParamValue(pSecretKey) = aCSVString(iSecretKey)
                                If pEnableSSL > -1 Then ParamValue(pEnableSSL) = aCSVString(iEnableSSL)
                                If pSSLCertificate > -1 Then ParamValue(pSSLCertificate) = aCSVString(iSSLCertificate)
                                If pSSLKey > -1 Then ParamValue(pSSLKey) = aCSVString(iSSLKey)
                                If pAmazonRegion > -1 Then ParamValue(pAmazonRegion) = aCSVString(iAmazonRegion)
                                If pCluster > -1 Then ParamValue(pCluster) = aCSVString(iCluster)
                                If pAccessKey > -1 Then ParamValue(pAccessKey) = aCSVString(iAccessKey)
                                If pMongoDBSrv > -1 Then ParamValue(pMongoDBSrv) = aCSVString(iMongoDBSrv)
                                ' Writes every recognised column of this row in one call, pairing
                                ' aParameter.ToArray with ParamValue by position. An exception
                                ' from this call is not caught per row. It reaches the outer
                                ' Catch, which ends the import and reports only the exception
                                ' message, without the counts.
                                SecureSetRecipe_Parameter_Values("", "", aParameter.ToArray, ParamValue, RecipeName, 1, True, True)
                                ' Recipes created earlier in this row were already counted as
                                ' added, so only pre-existing recipes increase the updated count.
                                If bAdded = False Then RecipesUpdated += 1

                            End If
                        End If
                    End If
                Next
            End If

            ' Builds the counts text, for example 3 Recipes Added and 2 Recipes Updated on two
            ' lines. It is included in both the success and the error message.
            strT = RecipesAdded.ToString & " Recipes Added " & vbCrLf & RecipesUpdated.ToString & " Recipes Updated"
            ' Success is returned only when no row was recorded. Otherwise the message lists the
            ' row numbers right after the colon, as in Errors in Rows:2, 5, followed by the
            ' counts, so the caller still learns how many rows went through.
            If strErrors = "" Then
                aRetStr(0) = "Success"
                aRetStr(1) = strT
                Return aRetStr
            End If
            aRetStr(0) = "Error"
            aRetStr(1) = "Errors in Rows:" & strErrors & vbCrLf & strT
            Return aRetStr
        Catch ex As Exception
            ' Reached for failures outside the per-row handlers, such as a Nothing input array or
            ' an exception from the recipe write. It logs the message when error logging is
            ' enabled and returns the exception message without any counts.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localCSVImportRecipes: Main Exception: " & ex.Message)
            aRetStr(0) = "Error"
            aRetStr(1) = "Main Exception Error: " & ex.Message
            Return aRetStr
        End Try
    End Function

End Class
