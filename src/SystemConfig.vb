' Sets up the program's runtime environment at startup and keeps it in shared fields. Init fixes
' the thread culture, finds the install path (from the registry when asked) and derives the
' standard folders. It then reads ksmain.ini line by line through ReadIni and InterpreteIni into
' SysVar and the GCLV_Global collection, and builds the database connection strings with
' SetDBConnectionstring. Init has to run before other code reads SysVar paths or the variable
' collections, because INI values override the derived paths and feed the connection settings.
' Further helpers set the Windows clock through kernel32, load the calendar week rule for the
' current company from the database, and append dated log lines under the log path.
Imports System.IO
Imports System.Globalization

Public Class SystemConfig

    ''' <summary> Xml-Objekt lesen Functions Data </summary>
    Public Shared Xml_Tables As Xml.XmlDocument

    ''' <summary> aktuelle Region Setup ( Land ) </summary>
    Public Shared CLV_SysSprache As CollectionVars

    'Windows Formate mit Region übernehmen
    Declare Function GetSystemDefaultLangID Lib "kernel32.dll" () As Int32
    ''' <summary>
    ''' VerLanguageName writes a language name into szLang and returns its length; GetSystemLanguage
    ''' uses only that length.
    ''' </summary>
    Declare Function VerLanguageName Lib "kernel32.dll" Alias "VerLanguageNameA" (ByVal wLang As Int32, ByVal szLang As String, ByVal nSize As Int32) As Int32

    ''' <summary>
    ''' SetSystemZeit reads the current time with GetSystemTime and writes the new one with
    ''' SetLocalTime, both taking the structure below by reference.
    ''' </summary>
    Public Declare Function SetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SystemTime) As Long
    Public Declare Function SetLocalTime Lib "kernel32.dll" (ByRef lpSystemTime As SystemTime) As Long
    Public Declare Function GetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SystemTime) As Long

    ''' <summary>
    ''' Mirrors the Windows SYSTEMTIME record as eight 16-bit values in this exact order; it is
    ''' passed by reference to kernel32, so fields must not be reordered or retyped.
    ''' </summary>
    Public Structure SystemTime
        Dim wYear As UShort
        Dim wMonth As UShort
        Dim wDayOfWeek As UShort
        Dim wDay As UShort
        Dim wHour As UShort
        Dim wMinute As UShort
        Dim wSecond As UShort
        Dim wMilliseconds As UShort
    End Structure

    ''' <summary>T983 Kunde (nur im Report zul.Set) </summary>
    Public Shared PrimaryDataTable As DataTable = Nothing
    ''' <summary>T903 Report ( nur im Report 000 und 002 )</summary>
    Public Shared SecondaryDataTable As DataTable = Nothing

    ''' <summary>
    ''' Init fills this with the five CollectionVars objects below, each keyed by its own Name, so
    ''' code can look a collection up by name.
    ''' </summary>
    Public Shared GCL_Vars As New Collection

    ''' <summary>Objekt global variable </summary>
    Public Shared GCLV_Global As New CollectionVars("Global")
    ''' <summary> Objekt Messagetexte </summary>
    Public Shared GCLV_Msg As New CollectionVars("Msg")
    ''' <summary> Objekt Messagetexte </summary>
    Public Shared GCLV_Print As New CollectionVars("Print")
    ''' <summary>Objekt Application global variable</summary>
    Public Shared ApplicationSettings As New CollectionVars("Appl")
    ''' <summary>Objekt Application help Variable ( c_ks_* ) </summary>
    Public Shared HelpSettings As New CollectionVars("Hlp")
    ''' <summary>Objekt akt.Company</summary>
    Public Shared G_Comp As New O_Company
    ''' <summary>Objekt akt.BenutzerId</summary>
    Public Shared G_User As New O_User

    ''' <summary>Suppress User-Dialogs Including MsgBox and Console ( Only ONE Character in INI $SETTINGS)</summary>
    ''' <remarks></remarks>
    Public Shared G_MsgSuppress As MsgSuppress = MsgSuppress.NoSuppress

    ''' <summary>
    ''' Returns Nothing when the variable is not set, which Init checks before using the result.
    ''' </summary>
    Private Shared Function GetSystemVariable(AVarname As String) As String
        Return Environment.GetEnvironmentVariable(AVarname)
    End Function

    ' Umgebung setzen
    ' wird ganz am Anfang im Startup() aufgerufen
    Public Shared Function Init(Optional APathFromReg As Boolean = False, Optional AHostName As String = "") As String
        ' AMsg collects error text and is the return value; an empty result means every step,
        ' including the connection setup, ran. AStep records the last registry step reached, so an
        ' error message can say where reading stopped.
        Dim AMsg As String = ""
        Dim retval As Boolean

        Dim l_Dbserver, l_DbDataSrc, l_Dbname As String
        Dim l_Dbis, l_Dbuser, l_Dbpw As String
        l_Dbuser = "" : l_Dbpw = ""
        Dim USN As String = ""

        ' DF is taken from the culture in place on entry, before the culture object is replaced
        ' below, so the separators stored at the end come from that earlier object.
        Dim DF As DateTimeFormatInfo = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat
        Dim AStep As String = "0"

        Try
            ' A fresh culture with useUserOverride False drops the user's regional customisations
            ' and keeps the culture defaults; the long time pattern is then forced to 24-hour
            ' HH:mm:ss for this thread.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.Name, False)
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern = "HH:mm:ss"

            'Programm-Pfad
            Dim cKey As Microsoft.Win32.RegistryKey = Nothing
            If APathFromReg Then
                ' LocalMachine x64 / or x86
                'SYSTEMPATH aus Registry lesen
                SysVar.Gs_SYSTEMPATH = ""
                AStep = "Reg1"
                ' Lookup order is the KSSystem key, then the PKS key in the 64-bit view, then the
                ' same two in the 32-bit view. Each OpenSubKey result replaces cKey, so a missing
                ' subkey leaves cKey Nothing and triggers the next fallback; the first key found
                ' supplies StartPath.
                cKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                If cKey IsNot Nothing Then cKey = cKey.OpenSubKey("Software\DALTETEC\KSSystem", False)
                AStep = "Reg2"
                If cKey IsNot Nothing Then SysVar.Gs_SYSTEMPATH = cKey.GetValue("StartPath")
                AStep = "Reg3"
                If cKey Is Nothing Then
                    cKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                    If cKey IsNot Nothing Then
                        cKey = cKey.OpenSubKey("Software\DALTETEC\PKS", False)
                        If cKey IsNot Nothing Then SysVar.Gs_SYSTEMPATH = cKey.GetValue("StartPath")
                    End If
                End If
                AStep = "Reg4"
                If cKey Is Nothing Then
                    cKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                    If cKey IsNot Nothing Then cKey = cKey.OpenSubKey("Software\DALTETEC\KSSystem", False)
                    AStep = "Reg5"
                    If cKey IsNot Nothing Then SysVar.Gs_SYSTEMPATH = cKey.GetValue("StartPath")
                    AStep = "Reg6"
                    If cKey Is Nothing Then
                        cKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                        If cKey IsNot Nothing Then
                            cKey = cKey.OpenSubKey("Software\DALTETEC\PKS", False)
                            If cKey IsNot Nothing Then SysVar.Gs_SYSTEMPATH = cKey.GetValue("StartPath")
                        End If
                    End If
                End If
                AStep = "Readed?"
                ' When no key was found, the standard install folder is assumed.
                If SysVar.Gs_SYSTEMPATH.Length = 0 Then SysVar.Gs_SYSTEMPATH = "C:\Program Files (x86)\PKS\"

            End If
            AMsg += AStep
        Catch ex As Exception
            ' A registry failure ends Init at once with a path of C:\, skipping host, INI and
            ' database setup.
            AMsg = "Init Reg Err Pkt:" + AStep + ex.Message + vbNewLine
            SysVar.Gs_SYSTEMPATH = "C:\"
            Init = AMsg
            Exit Function
        End Try

        ' Also covers a call without registry lookup when no path was set beforehand.
        If SysVar.Gs_SYSTEMPATH.Length = 0 Then SysVar.Gs_SYSTEMPATH = "C:\"

        Try
            AStep = "GetHostName"
            SysVar.G_HostName = System.Net.Dns.GetHostName()
            ' If the name cannot be resolved, the host name becomes unknown and the error text is
            ' appended.
            SysVar.G_HostIP = GetIPv4Address(SysVar.G_HostName)
            ' G_Host keeps the machine name; G_HostName may be replaced further down for
            ' terminal-server use.
            SysVar.G_Host = SysVar.G_HostName 'kann durch Init-Parameter Terminal True geändert werden
        Catch ex As Exception
            SysVar.G_HostName = "unknown"
            AMsg += " GetIpv4:" + ex.Message + vbNewLine
        End Try

        Try
            ' Every folder is derived from the system path with a trailing backslash, so file
            ' names can be appended directly. ReadIni runs afterwards and may replace any of them,
            ' but paths derived from a replaced one, such as the data picture path, are not
            ' recomputed.
            SysVar.Gs_LIBPATH = SysVar.Gs_SYSTEMPATH + "lib\"   'Library Path
            SysVar.Gs_HLPPATH = SysVar.Gs_LIBPATH + "hlp\"      'Help Path
            SysVar.Gs_PICPATH = SysVar.Gs_LIBPATH + "pictures\" 'LIB Bildpath logo
            SysVar.Gs_DATAPATH = SysVar.Gs_SYSTEMPATH + "data\"
            SysVar.Gs_DATAPICPATH = SysVar.Gs_DATAPATH + "pictures\"  'Data Bildpath: Kunde, Geraet, logo
            SysVar.Gs_BACKUPPATH = SysVar.Gs_SYSTEMPATH + "backup\"
            SysVar.Gs_IMPORTPATH = SysVar.Gs_SYSTEMPATH + "import\"
            SysVar.Gs_EXPORTPATH = SysVar.Gs_SYSTEMPATH + "Export\"
            SysVar.Gs_ARCHIVPATH = SysVar.Gs_IMPORTPATH + "Archiv\"
            ' Report paths are relative to the working directory, not to the system path.
            SysVar.Gs_REPORTPATH = "..\Reports\"  'Report .frx Pfad
            SysVar.Gs_REPORTDATAPATH = "..\dataReports\"
            SysVar.Gs_REPORTPATHCUST = ""
            SysVar.Gs_LOGPATH = SysVar.Gs_SYSTEMPATH + "log\"
            ' The import file name is built from the machine name here, before the terminal-server
            ' block can swap G_HostName for the user name.
            SysVar.Gs_IMPFile = "Imp_" + SysVar.G_HostName

            ' Takes the currency decimal separator of the adjusted culture.
            SysVar.G_SepNum = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator

            ' The system language is only a default; a Language entry in the INI overwrites
            ' Gs_LANG.
            SysVar.Gs_LANG = GetLanguage()

            ' This assignment replaces the text gathered so far, including the registry step
            ' marker and any host lookup error. From here on, only INI errors and later messages
            ' decide whether the database block runs.
            AMsg = ReadIni()

            'CollectionVars 'Global' Werte put's
            GCLV_Global.Put(SysVar.Gs_DATAPICPATH, "G_DATAPICPATH")
            ' These values are stored after ReadIni, so the picture paths reflect INI overrides.
            GCLV_Global.Put(SysVar.Gs_PICPATH, "G_PICPATH")
            GCLV_Global.Put(SysVar.cPelnefenComp, "$SUWECOMP")
            GCLV_Global.Put("info@vendor.example", "$SUWEMAIL")
            GCLV_Global.Put("www.vendor.example", "$SUWEWEB")
            ' Clearing first lets Init run more than once, since Collection.Add throws on a key
            ' that is already present.
            GCL_Vars.Clear()
            For Each c As CollectionVars In {GCLV_Global, GCLV_Msg, GCLV_Print, ApplicationSettings, HelpSettings} : GCL_Vars.Add(c, c.Name) : Next

        Catch ex As Exception
            AMsg += "Init Variable:" + ex.Message + vbNewLine
        End Try

        Try
            ' G_TerminalServer and G_CfgFromHost come from the INI, so this block must follow
            ' ReadIni. On a terminal server the host name becomes the logged-on user's name, and a
            ' non-empty AHostName argument overrides both.
            If SysVar.G_TerminalServer Then
                'Wichtig für die richtige Terminal-Auswahl beim Login-Fenster!!!
                USN = GetSystemVariable("USERNAME")
                If Not USN Is Nothing Then
                    If USN.Length > 0 Then
                        SysVar.G_HostName = USN
                    End If
                End If

                If AHostName.Length > 0 Then SysVar.G_HostName = AHostName
            End If

            If SysVar.G_CfgFromHost Then
                ' With CfgFromHost the terminal name is taken from the final host name, overriding
                ' any TerminalName entry read from the INI.
                SysVar.G_TerminalName = SysVar.G_HostName 'Computername von Client -TermninalServer
            End If
        Catch ex As Exception
            AMsg += " Init TermServer:" + ex.Message + vbNewLine
        End Try

        'Datenbank-Umgebung lesen!
        If AMsg.Length = 0 Then
            Try
                ' CheckLicense as written returns True, so this early return is not reached.
                retval = CheckLicense()
                If retval = False Then
                    AMsg = "License is wrong!"
                    Return AMsg
                End If

                'default DB 
                SysVar.DBConTyp = GCLV_Global.GetValue("DBCONTYP")
                ' The main connection is always built. G_DBServer joins server and data source
                ' with a backslash even when one is empty; for example, server SRV and a blank
                ' source give SRV\.
                l_Dbserver = GCLV_Global.GetValue("DBSERVER") : l_DbDataSrc = GCLV_Global.GetValue("DBDATASRC")
                SysVar.G_DBServer = l_Dbserver + "\" + l_DbDataSrc
                l_Dbname = GCLV_Global.GetValue("DBNAME") : SysVar.G_DBNAME = l_Dbname
                ' Integrated security, user and password are trimmed because SetDBConnectionstring
                ' tests their lengths to choose the login form.
                l_Dbis = Trim(GCLV_Global.GetValue("DBIS"))
                l_Dbuser = Trim(GCLV_Global.GetValue("DBUSER"))
                l_Dbpw = Trim(GCLV_Global.GetValue("DBPW"))

                ' SetDBConnectionstring also sets SysVar.DBConnectionServer, so after the ERP and
                ' PZE calls below that field holds the last connection built, not the main one.
                SysVar.DBConnectionString = SetDBConnectionstring(SysVar.DBConTyp, l_Dbserver, l_DbDataSrc, l_Dbname,
                                                                     l_Dbis, l_Dbuser, l_Dbpw)

                'ERP BDE
                SysVar.DBConTypERP = GCLV_Global.GetValue("DBERP_CONTYP")
                l_Dbserver = GCLV_Global.GetValue("DBERP_SERVER") : l_DbDataSrc = GCLV_Global.GetValue("DBERP_DATASRC")
                l_Dbname = GCLV_Global.GetValue("DBERP_NAME")
                l_Dbis = Trim(GCLV_Global.GetValue("DBERP_IS"))
                l_Dbuser = Trim(GCLV_Global.GetValue("DBERP_USER"))
                l_Dbpw = Trim(GCLV_Global.GetValue("DBERP_PW"))

                ' The ERP string is built only when a name or data source is configured; otherwise
                ' DBConnectionStringERP keeps its previous value.
                If l_Dbname.Length > 0 Or l_DbDataSrc.Length > 0 Then
                    SysVar.DBConnectionStringERP = SetDBConnectionstring(SysVar.DBConTypERP, l_Dbserver, l_DbDataSrc, l_Dbname,
                                                                       l_Dbis, l_Dbuser, l_Dbpw)
                End If


                'PZE BDE
                SysVar.DBConTypPZE = GCLV_Global.GetValue("DBPZE_CONTYP")
                l_Dbserver = GCLV_Global.GetValue("DBPZE_SERVER") : l_DbDataSrc = GCLV_Global.GetValue("DBPZE_DATASRC")
                l_Dbname = GCLV_Global.GetValue("DBPZE_NAME")
                l_Dbis = Trim(GCLV_Global.GetValue("DBPZE_IS"))
                l_Dbuser = Trim(GCLV_Global.GetValue("DBPZE_USER"))
                l_Dbpw = Trim(GCLV_Global.GetValue("DBPZE_PW"))
                ' The same rule applies to the PZE connection.
                If l_Dbname.Length > 0 Or l_DbDataSrc.Length > 0 Then
                    SysVar.DBConnectionStringPZE = SetDBConnectionstring(SysVar.DBConTypPZE, l_Dbserver, l_DbDataSrc, l_Dbname,
                                                                   l_Dbis, l_Dbuser, l_Dbpw)
                End If

            Catch ex As Exception
                AMsg += "Init Lic:" + ex.Message + vbNewLine
            End Try
        End If


        ' Reached on every path except the early returns after a registry error or a failed
        ' license check.
        SysVar.G_SepDate = DF.DateSeparator
        SysVar.G_SepTime = DF.TimeSeparator
        Return AMsg
    End Function

    Public Shared Function GetLanguage() As String
        Dim result As String = ""

        'sLang wird als Parameter übergeben
        Try
            ' Any exception falls back to DEU; GetSystemLanguage also catches its own errors.
            result = GetSystemLanguage(SysVar.Gs_LANGUAGE)
        Catch ex As Exception
            result = "DEU"
        End Try
        Return result
    End Function

    Private Shared Function GetSystemLanguage(ALanguageText As String) As String
        Dim sBuffer As String
        Dim LangId, LangLen As Integer
        Dim ALang As String

        Try
            ' VerLanguageName fills the 64-character buffer and returns the name's length, and
            ' only that length decides the result: exactly 21 gives DEU, anything else ENG. The
            ' name text first assigned to the result is overwritten at the end, so the caller only
            ' ever gets DEU or ENG.
            sBuffer = Space(64)
            LangId = GetSystemDefaultLangID()
            LangLen = VerLanguageName(LangId, sBuffer, Len(sBuffer))
            GetSystemLanguage = Left(sBuffer, LangLen)
            ALanguageText = Left(sBuffer, LangLen)
            ALang = "ENG"
            If LangLen = 21 Then ALang = "DEU"
        Catch ex As Exception
            ALang = "DEU"
        End Try
        GetSystemLanguage = ALang
    End Function

    ''' <summary>
    ''' Resolves the name through DNS and walks the address list. Each IPv4 entry overwrites the
    ''' previous one, so the last IPv4 address is returned, or an empty string when there is none.
    ''' Resolution errors reach the caller.
    ''' </summary>
    Public Shared Function GetIPv4Address(AHostName As String) As String
        Dim AIp As String = String.Empty
        Dim HostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(AHostName)

        For Each IpAddr As System.Net.IPAddress In HostEntry.AddressList
            If IpAddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then AIp = IpAddr.ToString()
        Next
        Return AIp
    End Function

    Private Shared Function ReadIni() As String
        Dim FileStr As FileStream = Nothing
        Dim IniStr As StreamReader = Nothing
        Dim ALine As String = ""
        Dim AErr As String = ""

        Try
            ' The INI lives in the lib folder, so Gs_LIBPATH must be set first; the file is opened
            ' read-only and shared for reading. A missing file is logged, and its message is
            ' returned without any setting applied.
            FileStr = New FileStream(SysVar.Gs_LIBPATH + "ksmain.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            AErr = "IniFile ksmain.ini not found" + vbCr + ex.Message
            MsgLog(AErr, "ErrLog", EventLogEntryType.Error)
            Return AErr
        End Try

        Try
            IniStr = New StreamReader(FileStr)
            If IniStr IsNot Nothing Then
                ' Each line is cut at the # comment sign, and lines of one character or less are
                ' skipped. A failing entry, such as non-numeric text for a CInt key, ends the
                ' loop; entries already read stay applied, and the message names the offending
                ' line.
                Do Until IniStr.Peek() = -1
                    ALine = IniStr.ReadLine()
                    ALine = DaltetecHelper.DeleteToSign(ALine, "#")
                    If ALine.Length > 1 Then InterpreteIni(ALine)
                Loop
            End If
        Catch ex As Exception
            AErr = "Fehler in ksmain.ini in Line: " + ALine
            MsgLog(AErr, "ErrLog", EventLogEntryType.Error)
        End Try

        ' Both streams are closed on every path once the file was opened.
        If IniStr IsNot Nothing Then IniStr.Close()
        If FileStr IsNot Nothing Then
            FileStr.Close()
            FileStr.Dispose()
        End If
        Return AErr
    End Function

    Private Shared Sub InterpreteIni(AValue As String)
        ' Splits at the first equals sign and trims both sides, so "DBName = A=B" gives key DBName
        ' and value "A=B". Lines without an equals sign and unknown keys are ignored.
        Dim APos As Integer = InStr(AValue, "=")

        If APos > 0 Then
            Dim AKey As String = Trim(Mid(AValue, 1, APos - 1))
            Dim AVal As String = Trim(Mid(AValue, APos + 1, AValue.Length - APos))

            ' Keys go either into GCLV_Global, where Init later reads the database settings, or
            ' directly into SysVar; some go to both. When a key repeats, the SysVar field ends up
            ' with the value from the later line.
            Select Case AKey
                Case "Language"
                    GCLV_Global.Put(AVal, "G_LANG")
                    SysVar.Gs_LANG = AVal
                Case "LastCompany"
                    GCLV_Global.Put(AVal, "G_COMPNR")
                    SysVar.Gs_Company = AVal
                Case "LastUser"
                    GCLV_Global.Put(AVal, "G_USERID")
                Case "KSTables"
                    GCLV_Global.Put(AVal, "$KSTAB")
                    SysVar.G_TablesXml = AVal
                Case "KSMasks"
                    GCLV_Global.Put(AVal, "$KSMASK")
                    SysVar.G_MaskXml = AVal
                Case "DBConTyp"
                    GCLV_Global.Put(AVal, "DBCONTYP")
                    SysVar.DBConTyp = AVal
                Case "DBServer"
                    GCLV_Global.Put(AVal, "DBSERVER")
                Case "DBDataSource"
                    ' A blank data source is not stored, so any earlier value stays in place.
                    If Trim(AVal).Length > 0 Then GCLV_Global.Put(AVal, "DBDATASRC")
                Case "DBName"
                    GCLV_Global.Put(AVal, "DBNAME")
                    ' DBName also sets the customer identifier; a KundenKn entry later in the file
                    ' replaces it.
                    SysVar.G_KUNDENKN = AVal
                Case "DBIntegratedSecurity"
                    GCLV_Global.Put(AVal, "DBIS")
                Case "DBUser"
                    GCLV_Global.Put(AVal, "DBUSER")
                Case "DBPW"
                    GCLV_Global.Put(AVal, "DBPW")
                Case "DBERP_ConTyp"
                    GCLV_Global.Put(AVal, "DBERP_CONTYP")
                    SysVar.DBConTyp = AVal
                Case "DBERP_Server"
                    GCLV_Global.Put(AVal, "DBERP_SERVER")
                Case "DBERP_DataSource"
                    GCLV_Global.Put(AVal, "DBERP_DATASRC")
                Case "DBERP_Name"
                    GCLV_Global.Put(AVal, "DBERP_NAME")
                Case "DBERP_IntegratedSecurity"
                    GCLV_Global.Put(AVal, "DBERP_IS")
                Case "DBERP_User"
                    GCLV_Global.Put(AVal, "DBERP_USER")
                Case "DBERP_PW"
                    GCLV_Global.Put(AVal, "DBERP_PW")
                Case "DBPZE_ConTyp"
                    GCLV_Global.Put(AVal, "DBPZE_CONTYP")
                    SysVar.DBConTyp = AVal
                Case "DBPZE_Server"
                    GCLV_Global.Put(AVal, "DBPZE_SERVER")
                Case "DBPZE_DataSource"
                    GCLV_Global.Put(AVal, "DBPZE_DATASRC")
                Case "DBPZE_Name"
                    GCLV_Global.Put(AVal, "DBPZE_NAME")
                Case "DBPZE_IntegratedSecurity"
                    GCLV_Global.Put(AVal, "DBPZE_IS")
                Case "DBPZE_User"
                    GCLV_Global.Put(AVal, "DBPZE_USER")
                Case "DBPZE_PW"
                    GCLV_Global.Put(AVal, "DBPZE_PW")
                Case "DataPath"
                    SysVar.Gs_DATAPATH = AVal
                Case "DataPicPath"
                    SysVar.Gs_DATAPICPATH = AVal
                Case "ReportPath"
                    SysVar.Gs_REPORTPATH = AVal
                Case "ReportPathCustom"
                    SysVar.Gs_REPORTPATHCUST = AVal
                Case "ReportDataPath"
                    SysVar.Gs_REPORTDATAPATH = AVal
                Case "BackupPath"
                    SysVar.Gs_BACKUPPATH = AVal
                Case "ShowFieldName"
                    ' CBool throws on text it cannot convert, which ends the INI reading.
                    SysVar.G_SHOWFIELDNAME = CBool(AVal)
                Case "ShowCallName"
                    SysVar.G_CallName = ValueConverter.StrToBoolean(AVal)
                Case "ImportPath"
                    SysVar.Gs_IMPORTPATH = AVal
                Case "ExportPath"
                    SysVar.Gs_EXPORTPATH = AVal
                Case "ArchivPath"
                    SysVar.Gs_ARCHIVPATH = AVal
                Case "LogPath"
                    SysVar.Gs_LOGPATH = AVal
                Case "TerminalImportPath"
                    ' TerminalImportPath sets the ERP import path as well, so an ErpImportPath
                    ' entry takes effect only if it appears after it in the file.
                    SysVar.Gs_IMPTERMPATH = AVal
                    SysVar.Gs_IMPTERMPATH_ERP = AVal
                Case "TerminalImportPathLocal"
                    SysVar.Gs_IMPTERMPATHLOCAL = AVal
                Case "TerminalImportIntervall"
                    SysVar.Gs_IMPTERMINTV = CInt(AVal)
                Case "TerminalName"
                    SysVar.G_TerminalName = AVal
                Case "ErpImportPath"
                    SysVar.Gs_IMPTERMPATH_ERP = AVal
                Case "ExportIntervall"
                    SysVar.Gs_EXPORTINTV = CInt(AVal)
                Case "DBLogImport"
                    SysVar.G_Log = CInt(AVal)
                Case "LogSQL"
                    SysVar.G_LogSql = CInt(AVal)
                Case "LogExport"
                    SysVar.G_LogExport = CInt(AVal)
                Case "KundenKn"
                    SysVar.G_KUNDENKN = AVal
                Case "JobTime"
                    SysVar.G_JobTime = CInt(AVal)
                Case "MODSZE"
                    ' Any non-zero number turns the flag on; for example, 2 gives True and 0 gives
                    ' False.
                    SysVar.G_MODSZE = CInt(AVal) <> 0
                Case "COMPort"
                    SysVar.G_ComPort = AVal
                Case "COMPort2"
                    SysVar.G_ComPort2 = AVal
                Case "COMPortPS"
                    SysVar.G_ComPortPS = AVal
                Case "StartWait"
                    SysVar.G_StartWait = CInt(AVal)
                Case "DBCreated"
                    SysVar.G_DBCreated = CInt(AVal)
                Case "DBSicherung"
                    SysVar.G_DBSich = CInt(AVal) <> 0
                Case "TerminalServer"
                    SysVar.G_TerminalServer = ValueConverter.StrToBoolean(AVal)
                Case "CfgFromHost"
                    SysVar.G_CfgFromHost = ValueConverter.StrToBoolean(AVal)
            End Select
        End If
    End Sub

    Public Shared Function SetDBConnectionstring(ADBConTyp As String, ADBHost As String, ADBSrc As String,
                                                 ADBName As String, ADBDis As String, ADBUser As String, ADBPW As String) As String
        Dim retval As String = ""


        ' Normalises the data source. LOCAL becomes (LOCAL). A host other than LOCAL is put in
        ' front with a backslash, or stands alone when there is no data source. Example: host SRV
        ' and source SQLEXPRESS give SRV\SQLEXPRESS, while host LOCAL keeps the source unchanged.
        If ADBSrc.ToUpper = "LOCAL" Then ADBSrc = "(" + ADBSrc + ")"

        If Not ADBHost.ToUpper = "LOCAL" Then
            If ADBSrc.Length > 0 Then
                If ADBHost.Length > 0 Then ADBSrc = ADBHost + "\" + ADBSrc
            Else
                ADBSrc = ADBHost
            End If
        End If

        ' Only OLEDB adds a provider prefix; every other type yields a plain server-style string.
        Select Case ADBConTyp
            Case "OLEDB"
                retval = "Provider=Microsoft.Jet.OLEDB.4.0; Extended Properties=dBase IV;"
            Case Else
        End Select

        retval += "Data Source = " + ADBSrc
        ' A non-empty integrated-security value replaces user and password entirely; otherwise
        ' each credential is added only when non-empty. Example: source SRV\SQLEXPRESS, user u,
        ' password p and name DB1 give "Data Source = SRV\SQLEXPRESS; User ID  = u; Password = p;
        ' Initial Catalog=DB1".
        If ADBDis.Length > 0 Then
            retval += "; Persist Security Info = false"
            retval += "; Integrated Security=" + ADBDis
        Else
            If ADBUser.Length > 0 Then retval += "; User ID  = " + ADBUser
            If ADBPW.Length > 0 Then retval += "; Password = " + ADBPW
        End If

        ' DBConnectionServer keeps the same string without a catalog and is overwritten by every
        ' call.
        SysVar.DBConnectionServer = retval 'Connection-String without Initial CATALOG
        If ADBName.Length > 0 Then retval += "; Initial Catalog=" + ADBName

        Return retval
    End Function

    Public Shared Function CheckLicense() As Boolean
        CheckLicense = True
    End Function

    ''' <summary> Systemzeit SetzenNur </summary>
    ''' <param name="ADatum">dd.MM.yyyy HH:mm:ss</param>
    ''' <returns></returns>
    Public Shared Function SetSystemZeit(ADatum As String) As Boolean
        Dim retval As Boolean = False
        Dim STsystime As SystemTime = New SystemTime
        Dim lYear As UShort = 0, lMonth As UShort = 0, lWeekday As UShort = 0, lDay As UShort = 0
        Dim lHour As UShort = 0, lMinute As UShort = 0, lSecond As UShort = 0

        ' Parts are read from fixed positions of dd.MM.yyyy HH:mm:ss: day 1-2, month 4-5, year
        ' 7-10, hour 12-13, minute 15-16, second 18-19. A non-numeric slice leaves that part at 0.
        If IsNumeric(Mid(ADatum, 7, 4)) Then lYear = CInt(Mid(ADatum, 7, 4))
        If IsNumeric(Mid(ADatum, 4, 2)) Then lMonth = CInt(Mid(ADatum, 4, 2))
        If IsNumeric(Mid(ADatum, 1, 2)) Then lDay = CInt(Mid(ADatum, 1, 2))
        If IsNumeric(Mid(ADatum, 12, 2)) Then lHour = CInt(Mid(ADatum, 12, 2))
        If IsNumeric(Mid(ADatum, 15, 2)) Then lMinute = CInt(Mid(ADatum, 15, 2))
        If IsNumeric(Mid(ADatum, 18, 2)) Then lSecond = CInt(Mid(ADatum, 18, 2))
        ' Nothing is set unless the first ten characters form a date the current culture accepts.
        If IsDate(Mid(ADatum, 1, 10)) Then
            lWeekday = Weekday(CDate(Mid(ADatum, 1, 10)), FirstDayOfWeek.Sunday)
            ' GetSystemTime pre-fills the structure, and every field is then overwritten before
            ' writing.
            GetSystemTime(STsystime)
            STsystime.wYear = lYear
            STsystime.wMonth = lMonth
            STsystime.wDayOfWeek = lWeekday
            STsystime.wDay = lDay
            ' Date and time are only written when a time part is given; hour 00 counts. Without
            ' one the clock is not touched and False is returned.
            If IsNumeric(Mid(ADatum, 12, 2)) Then
                retval = True
                STsystime.wHour = lHour
                STsystime.wMinute = lMinute
                STsystime.wSecond = lSecond
                STsystime.wMilliseconds = 0

                ' The local time is written twice. The second call sets the same value again once
                ' the new date is in place, so a daylight-saving difference between the old and
                ' the new date is taken into account.
                SetLocalTime(STsystime)
                SetLocalTime(STsystime)
            End If
        End If
        Return retval

    End Function

    ''' <summary>5 Woche nach DIN gem. Format date based on wikipedia</summary>
    Public Shared Sub SetWeekRule()
        Dim Da As Object = Nothing
        Dim ARet As DataSet
        Dim dt As DataTable
        Dim r As DataRow
        Dim so As Object

        Dim s_Select As String

        ' Quotes in the company number are doubled so it stays a valid SQL string literal. The
        ' rule is fetched for that company, so G_Comp must be set and the database reachable.
        s_Select = "select ksmaster.dbo.ksfc_T900GetValue('" + Replace(G_Comp.Nr, "'", "''") + "','CALWEEKRULE')"
        ARet = ContentFormatter.GetDataSql("T900", s_Select, Da, Nothing, "", Nothing)
        If Not ARet Is Nothing Then
            dt = ARet.Tables("T900")
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    r = dt.Rows(0)
                    so = r.Item(0)
                    If Not so Is System.DBNull.Value Then
                        If IsNumeric(so) Then
                            so = CInt(so)
                            ' Values 0, 1 and 2 map to the three .NET week rules. Other numbers,
                            ' NULL, non-numeric results or an empty result leave the current rule
                            ' unchanged, and only the current thread's culture is changed.
                            Select Case so
                                Case 0 : System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule = System.Globalization.CalendarWeekRule.FirstDay
                                Case 1 : System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule = System.Globalization.CalendarWeekRule.FirstFullWeek
                                Case 2 : System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule = System.Globalization.CalendarWeekRule.FirstFourDayWeek
                            End Select
                        End If
                    End If
                End If
            End If
        End If
    End Sub 'SetWeekRule


    Public Shared Sub MsgLog(ByRef AMsg As String, ByRef AMsgGrp As String, ByRef AType As System.Diagnostics.EventLogEntryType)
        ' The line format is start timestamp, host name, user id, two dashes, then the message;
        ' the user part is empty when no user object exists.
        Dim s_User As String = "" 'no User > NO SQL-Errors
        If G_User IsNot Nothing Then
            s_User = G_User.UserId
        End If
        Dim SMsg As String = SysVar.G_DATESTART.ToString + " " + SysVar.G_HostName + " " + s_User + "  --  " + AMsg
        WriteLog(SMsg, AMsgGrp)
    End Sub

    Public Shared Sub WriteLog(ByRef AMsg As String, ByRef AMsgGrp As String)
        Dim lDate As String
        Dim LogPath As String
        Dim LogDatei As String
        Dim AppDir As DirectoryInfo
        Dim FileStr As FileStream
        Dim LogStr As StreamWriter

        ' Logs are grouped by date: a folder l_ plus the date under the log path holds one file
        ' per message group, named group_date.txt, with spaces in the date replaced by
        ' underscores. The date comes from G_DATESTART, not the current time.
        lDate = DaltetecHelper.GetDate(2, SysVar.G_DATESTART, "_", "_", False)
        lDate = Replace(lDate, " ", "_")
        LogPath = SysVar.Gs_LOGPATH + "l_" + lDate
        LogDatei = LogPath + "\" + AMsgGrp + "_" + lDate + ".txt"

        'Wenn nicht vorhanden, create LogPath
        AppDir = New DirectoryInfo(LogPath)
        ' Directory creation is outside the Try, so a failure there reaches the caller, while
        ' write errors below are swallowed.
        If AppDir.Exists = False Then AppDir.Create()

        Try
            FileStr = New FileStream(LogDatei, FileMode.OpenOrCreate, FileAccess.Write)
            LogStr = New StreamWriter(FileStr)
            ' Seeking to the end appends to an existing file instead of overwriting its start.
            LogStr.BaseStream.Seek(0, SeekOrigin.End)
            LogStr.WriteLine(AMsg)
            LogStr.Close()
            FileStr.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
