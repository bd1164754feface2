Option Compare Text

Imports System.Configuration
Imports System.ComponentModel
Imports System.Runtime.Remoting
Imports System.ServiceProcess
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports TreeksLicensingLibraryCore.TLLInterface
Imports System.Net
Imports System.Configuration.Install
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports log4net

''' <summary>
''' Windows service that runs the web server, keeps a TCP session on local port 93 and mirrors its
''' replies into the public lists below, and runs daily licence and log purge timers. OnStart calls
''' LoadDatabase and then LoadSettings. LoadSettings starts HTTPThread and AxiaGPIOThread as its
''' last step, so every field those threads read is set before they run. Option Compare Text makes
''' the = and Select Case string comparisons in this class case-insensitive. String.Contains and
''' String.Equals stay ordinal and case-sensitive.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class LivewireService
    Inherits ServiceBase

    ''' <summary>
    ''' JsonIgnore makes Newtonsoft skip these fields whenever this object is serialised, so thread
    ''' handles never end up in JSON output.
    ''' </summary>
    <JsonIgnore()>
    Public AxiaGPIOThread As Thread
    <JsonIgnore()>
    Public AxiaAdvdThread As Thread
    <JsonIgnore()>
    Public HTTPThread As Thread
    <JsonIgnore()>
    Public WebSocket As Thread
    ''' <summary>
    ''' Opened by LoadDatabase and passed by reference to Http and Licence, so all three work on the
    ''' same LiteDB instance. It is disposed last in OnStop.
    ''' </summary>
    Public db As LiteDB.LiteDatabase
    ''' <summary>
    ''' Replaced by StartAxiaGPIO on every reconnect. The event handlers below read this field, not
    ''' their sender argument, so they always act on the newest connection object.
    ''' </summary>
    Public axiagpio As TCPConnection
    ''' <summary>
    ''' Created in LoadSettings while axiagpio may still be Nothing. AxiaGpioConnected sets its
    ''' connection to the live socket once the link is up.
    ''' </summary>
    Public AxiaGpioObj As AxiaGPIO

    ''' <summary>
    ''' Built by StartHttp on HTTPThread. Code that runs on socket or watcher callbacks checks it
    ''' for Nothing, because those callbacks can fire before StartHttp has assigned it.
    ''' </summary>
    Public http As Http
    Public advd As LivewireAdvertismentClient

    ''' <summary>
    ''' Each CheckLicence call replaces this with a new thread running CheckLicenceThreaded.
    ''' </summary>
    Public LicenceCheck As Thread

    ''' <summary>
    ''' Shared logger assigned at the start of OnStart. Every other member assumes it is already
    ''' set.
    ''' </summary>
    <JsonIgnore()>
    Public Shared logger As ILog

    ''' <summary>
    ''' Filled from Settings.xml by GetMailGroups and written back by SaveSettings. LoadSettings
    ''' passes this same list instance to EmailSettings.emailGroups, so a change made through either
    ''' reference is seen by both.
    ''' </summary>
    Public mailGroups As New List(Of EmailGroup)

    ''' <summary>
    ''' These mail fields are read from Settings.xml by GetMailGroups and only seed
    ''' mailsettings.Server. SaveSettings writes mailsettings.Server back, not these fields.
    ''' </summary>
    Public mailServer As String = ""

    Public mailPort As String = ""

    Public mailAuth As Boolean = False

    Public mailUser As String = ""

    Public mailPass As String = ""

    Public mailFrom As String = ""

    Public metertimer As New System.Timers.Timer
    ''' <summary>
    ''' LoadSettings wires Elapsed to CheckLicence with a one-day interval and decides whether the
    ''' timer runs.
    ''' </summary>
    Public licencetimer As New System.Timers.Timer


    ''' <summary>
    ''' Defaults that apply only until LoadSettings reads Settings.xml. CreateSettings writes
    ''' different values for a new file (for example webPort 80), so a fresh install does not end up
    ''' with these numbers.
    ''' </summary>
    Public WebPort As Integer = 84
    Public WebPortInterface As String = "0.0.0.0"
    Public websocketPort As Integer = 8090
    ''' <summary>
    ''' Thresholds kept as text and pasted verbatim into the LVL ICH and LVL OCH command strings.
    ''' With the defaults, a set line reads "CLIP.LEVEL:-100 CLIP.TIME:3000 LOW.LEVEL:-600
    ''' LOW.TIME:3000".
    ''' </summary>
    Public clipLevel As String = "-100"
    Public clipTime As String = "3000"
    Public lowLevel As String = "-600"
    Public lowTime As String = "3000"

    ''' <summary>
    ''' Set again from the certificate lookup. LoadSettings and StartHttp force it to False whenever
    ''' TryLoadCert returns Nothing, whatever Settings.xml said.
    ''' </summary>
    Public useSSL As Boolean = True
    ''' <summary>
    ''' TryLoadCert reads this as a store thumbprint, then as a certificate file path, then as the
    ''' guid of a stored certificate record, in that order.
    ''' </summary>
    Public sslCertPath As String = ""
    Private sslcert As X509Certificate2
    Public sslCertPass As String = ""

    ' Placeholder: licensing initialization key data
    Private bytInitChunk As Byte() = New Byte() {}

    ''' <summary>
    ''' Device state mirrored from the replies on the port 93 link, one entry per id. The
    ''' UpdateGlobal* methods update entries in place or append new ones. Only the GPI and GPO lists
    ''' are cleared when the link drops.
    ''' </summary>
    Public gpolist As New List(Of AxiaGPO)
    Public gpilist As New List(Of AxiaGPI)
    Public srclist As New List(Of AxiaSource)
    Public dstlist As New List(Of AxiaDestination)
    Public lvlich As New List(Of AxiaLVLICH)
    Public lvloch As New List(Of AxiaLVLOCH)
    Public mtrich As New List(Of AxiaMTRICH)
    Public mtroch As New List(Of AxiaMTROCH)

    ''' <summary>
    ''' Counts consecutive "name could not be resolved" results in CheckLicenceThreaded. The revoked
    ''' and expired outcomes and the success path set it back to zero.
    ''' </summary>
    Public licencConnectFail As Integer = 0
    ''' <summary>
    ''' Result of the most recent SET IPCLK line parsed by ParseIpConfiguration.
    ''' </summary>
    Public setConfig As SetConfiguration

    ''' <summary>
    ''' Each SendMail call that has recipients replaces this with a new sending thread.
    ''' </summary>
    Public mailSend As Thread
    ''' <summary>
    ''' LoadSettings wires Elapsed to CheckLogPurge with a one-day interval. keepsLogsForDays is the
    ''' age limit used by that purge.
    ''' </summary>
    Public logpurge As New Timers.Timer
    Public keepsLogsForDays As Integer = 14

    ''' <summary>
    ''' The setter acts only on a real change. Not _syslogEnabled is the opposite of the current
    ''' state, so value = Not _syslogEnabled is true only when value differs from it. Setting True
    ''' while already enabled therefore does not rebuild the appender, even if syslogServer has
    ''' changed; updateUDPAppender does that.
    ''' </summary>
    Public Property syslogEnabled As Boolean
        Set(value As Boolean)
            If value = Not _syslogEnabled Then
                If value Then
                    _syslogEnabled = True
                    ' Uses syslogServer and syslogPort as they stand at this moment. LoadSettings
                    ' reads both before it sets this property, so the appender is built for the
                    ' configured host.
                    enableUDPAppender(syslogServer, syslogPort)
                Else
                    _syslogEnabled = False
                    disableUDPAppender()
                End If
            End If
        End Set
        Get
            Return _syslogEnabled
        End Get
    End Property
    Private _syslogEnabled As Boolean = False
    Public syslogServer As String = "127.0.0.1"
    Public syslogPort As String = "514"
    ''' <summary>
    ''' Keeps the current remote appender so that disableUDPAppender can detach it later.
    ''' </summary>
    Private udpAppender As log4net.Appender.IAppender

    ''' <summary>
    ''' Removes any earlier appender first, so a second call re-targets the output instead of adding
    ''' a second one. If CreateUDPAppender returns Nothing, only a debug line is written and no
    ''' remote output is attached.
    ''' </summary>
    Public Sub enableUDPAppender(host As String, Optional port As String = "514")
        disableUDPAppender()
        udpAppender = Logger4net.CreateUDPAppender("DelayLogger", host, port)
        If IsNothing(udpAppender) Then
            logger.Debug("Unable to Resolve DNS Name")
            Return
        End If
        Logger4net.AddAppender2(logger, udpAppender)
        logger.Debug("External Syslog Enabled")
    End Sub

    ''' <summary>
    ''' Detaches the appender from the logger. The reference stays in udpAppender until
    ''' enableUDPAppender overwrites it.
    ''' </summary>
    Public Sub disableUDPAppender()
        If Not IsNothing(udpAppender) Then
            Logger4net.RemoveAppender2(logger, udpAppender)
        End If
    End Sub

    ''' <summary>
    ''' Re-targets remote logging by delegating to enableUDPAppender, which drops the old appender
    ''' first. _syslogEnabled is left as it is.
    ''' </summary>
    Public Sub updateUDPAppender(host As String, Optional port As String = "514")
        enableUDPAppender(host, port)
    End Sub

    ''' <summary>
    ''' Local NIC address. It is read from Settings.xml and also replaced by a NIC_IPADDR value in a
    ''' SET IPCLK reply, which saves the settings file straight away.
    ''' </summary>
    Public AxiaBind As String = "127.0.0.1"
    ''' <summary>
    ''' Theme index that StartHttp casts to Http.bootstrapTheme.
    ''' </summary>
    Public webTheme As Integer = 0

    Friend WithEvents LivewireWebService As System.ServiceProcess.ServiceController

    ''' <summary>
    ''' Opens bdsserver.db in the program folder and makes sure an admin account exists, so a new
    ''' database always has a login. LiteDB creates the file if it is missing.
    ''' </summary>
    Public Sub LoadDatabase()
        logger.Info("Starting LoadDatabase method.")

        Dim filename As String = System.AppDomain.CurrentDomain.BaseDirectory & "\bdsserver.db"
        logger.Info(String.Format("Database path: {0}", filename))

        db = New LiteDB.LiteDatabase(filename)
        logger.Info("Database object created.")

        Dim colusers As LiteDB.LiteCollection(Of lwuser) = db.GetCollection(Of lwuser)("users")
        logger.Info("Users collection retrieved.")

        ' The Username index supports the admin lookup below and later lookups by user name.
        colusers.EnsureIndex(Function(x) x.Username)
        logger.Info("Ensured index on Username.")

        ' The lazy query is enumerated twice by the two Count calls that follow, once for the log
        ' line and once for the test.
        Dim findadmin As IEnumerable(Of lwuser) = colusers.Find(Function(x) x.Username.Equals("admin"))
        logger.Info(String.Format("Found {0} users with username 'admin'.", findadmin.Count))

        If findadmin.Count < 1 Then
            logger.Info("Admin user not found. Creating new admin user.")

            ' The default password goes through PasswordHash.Encode, so the stored record holds
            ' the encoded form, not the literal text.
            Dim newuser As New lwuser With {
            .isAdmin = True,
            .Username = "admin",
            .Password = PasswordHash.Encode("password")
        }

            colusers.Insert(newuser)
            logger.Info("Admin user inserted.")
        Else
            logger.Info("Admin user already exists. Skipping insertion.")
        End If

        ' LiteDB 5 maps a type on its first use and is not safe when two threads do that at once,
        ' as two audio listeners opening together do; the sessions' type is mapped here first.
        db.GetCollection(Of RPCookie)("cookies").EnsureIndex(Function(x) x.SessionID)

        logger.Info("LoadDatabase method completed.")
    End Sub

    ''' <summary>
    ''' Rebuilds the web server on a new thread. If any step throws, for example because http is
    ''' already Nothing, the catch still starts a fresh thread, so a reload always ends with a new
    ''' StartHttp run.
    ''' </summary>
    Public Sub ReloadWebServer()
        Try
            http.Stop()
            HTTPThread.Abort()
            HTTPThread = Nothing
            http = Nothing
            HTTPThread = New Thread(AddressOf StartHttp)
            HTTPThread.Start()
        Catch ex As Exception
            HTTPThread = New Thread(AddressOf StartHttp)
            HTTPThread.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Receives WebSocket connect and disconnect events from Http. StartHttp wires these handlers.
    ''' </summary>
    Public LWRPStatsServer As New LWRPStatsServer

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Licence state shared with Http. LoadSettings and CheckLicenceThreaded set isValid.
    ''' </summary>
    Public EPLicence As Licence

    ''' <summary>
    ''' Created once in LoadSettings. CheckLicenceThreaded reads the owner name and serial number
    ''' from this instance while it checks with a fresh one.
    ''' </summary>
    Public tlli As TLLInterface
    ''' <summary>
    ''' Built in LoadSettings from the mail fields and groups. SendMail and SaveSettings read it.
    ''' </summary>
    Private mailsettings As EmailSettings

    ''' <summary>
    ''' These watch the "axiaadvd" and "axiagpior" Windows services and both report to
    ''' ServiceStatusChanged.
    ''' </summary>
    Private _serviceWatcherAdvd As ServiceWatcher
    Private _serviceWatcherGpio As ServiceWatcher

    ''' <summary>
    ''' Start order matters. The logger comes first because LoadDatabase logs, then the database,
    ''' then the settings file, then LoadSettings, which starts the worker threads. RestartThread
    ''' calls this with args set to Nothing.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' An argument such as "/delaystart=10000" pauses startup for 10000 ms before anything else
        ' runs. Every argument that contains "delaystart" is passed to CInt after the prefix is
        ' removed, so text that is not a number throws out of OnStart.
        If Not args Is Nothing AndAlso args.Count > 0 Then
            For i As Integer = 0 To args.Count - 1
                If args(i).Contains("delaystart") Then
                    Thread.Sleep(CInt(args(i).Replace("/delaystart=", "")))
                End If
            Next
        End If

        logger = LogManager.GetLogger("LivewireWebServiceLogger")
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("LivewireWebServiceLogger", "ALL")
        ' Writes to logs\LivewireWebServiceLogger.log under the program folder. CheckLogPurge
        ' later deletes old files from this folder and its subfolders.
        Dim comlogappender = Logger4net.CreateFileAppender("LivewireWebServiceLogger", System.AppDomain.CurrentDomain.BaseDirectory & "\logs\LivewireWebServiceLogger.log")
        Logger4net.AddAppender2(logger, comlogappender)
        logger.Info("Starting Livewire Web Service")
        ' Runs before LoadSettings because StartHttp and TryLoadCert use db.
        LoadDatabase()


        ' A missing Settings.xml is created with defaults first. LoadSettings reads the password,
        ' lowLevel, clipLevel, lowTime and clipTime nodes without checking for Nothing.
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\Settings.xml") = False Then
            CreateSettings()
        End If

        LoadSettings()

        ' Each watcher is built with the interval argument 5000. Both report any status change to
        ' ServiceStatusChanged.
        _serviceWatcherAdvd = New ServiceWatcher("axiaadvd", 5000)
        AddHandler _serviceWatcherAdvd.StatusChanged, AddressOf ServiceStatusChanged
        _serviceWatcherAdvd.Start()
        _serviceWatcherGpio = New ServiceWatcher("axiagpior", 5000)
        AddHandler _serviceWatcherGpio.StatusChanged, AddressOf ServiceStatusChanged
        _serviceWatcherGpio.Start()
    End Sub

    ''' <summary>
    ''' On any change of either watched service, pushes the status of all services to connected web
    ''' clients. The statuses are serialised once and then wrapped and serialised again, so
    ''' axiaServices holds a JSON string rather than a nested object. Nothing is sent until http
    ''' exists.
    ''' </summary>
    Private Sub ServiceStatusChanged(ByVal serviceName As String, ByVal newStatus As ServiceProcess.ServiceControllerStatus)
        Dim statuses = Http.GetServiceStatusAsJson()
        Dim jw = JsonConvert.SerializeObject(New With {.axiaServices = JsonConvert.SerializeObject(statuses)})
        If Not http Is Nothing Then
            http.BroadcastMessage(jw & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Reads the SMTP settings and the mail groups from Settings.xml into the fields above. An
    ''' exception at any point is logged, and the fields and groups that were not reached yet are
    ''' skipped.
    ''' </summary>
    Private Sub GetMailGroups(doc As XmlDocument)
        Try
            Dim defaultServer As String = "defaultMailServer"
            Dim defaultPort As String = "25"
            Dim defaultAuth As Boolean = False
            Dim defaultUser As String = "defaultUser"
            Dim defaultPass As String = "defaultPass"
            Dim defaultFrom As String = "defaultFrom"

            mailServer = GetValueOrDefault(doc, "/configuration/globalSettings/mailServer", defaultServer)
            mailPort = GetValueOrDefault(doc, "/configuration/globalSettings/mailPort", defaultPort)
            ' The text result is converted to Boolean by VB. "true" or "False" work in any letter
            ' case; text that is neither Boolean nor numeric throws into the catch below.
            mailAuth = GetValueOrDefault(doc, "/configuration/globalSettings/mailAuth", defaultAuth.ToString)
            mailUser = GetValueOrDefault(doc, "/configuration/globalSettings/mailUser", defaultUser)
            mailPass = GetValueOrDefault(doc, "/configuration/globalSettings/mailPass", defaultPass)
            mailFrom = GetValueOrDefault(doc, "/configuration/globalSettings/mailFrom", defaultFrom)

            Dim mailgroupNodes As XmlNodeList = doc.SelectNodes("/configuration/globalSettings/mailGroups/mailGroup")
            For i As Integer = 0 To mailgroupNodes.Count - 1
                Dim defaultGroupName As String = "defaultGroupName"
                ' A group with no stored guid gets a new one on every load until SaveSettings
                ' writes it to the file.
                Dim defaultGuid As String = Guid.NewGuid.ToString()

                Dim groupname = GetValueOrDefault(mailgroupNodes(i), "name", defaultGroupName)
                Dim groupGuid = GetValueOrDefault(mailgroupNodes(i), "guid", defaultGuid)

                Dim mg As New EmailGroup(groupname, groupGuid)
                ' SaveSettings writes addresses under the same "addresss" element name, so the
                ' reader and the writer must keep the same spelling.
                Dim addressNodes As XmlNodeList = mailgroupNodes(i).SelectNodes("addresss/address")
                For i2 As Integer = 0 To addressNodes.Count - 1
                    mg.Add(addressNodes(i2).InnerText)
                Next
                mailGroups.Add(mg)
            Next
        Catch ex As Exception
            logger.Error("Error while parsing Mail Groups XML: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns defaultValue both when the node is missing and when its text is empty; for example
    ''' &lt;mailPort/&gt; yields "25". It takes any XmlNode, so group fields are looked up with
    ''' relative paths such as "name".
    ''' </summary>
    Private Function GetValueOrDefault(doc As XmlNode, xPath As String, defaultValue As String) As String
        Dim selectedNode As XmlNode = doc.SelectSingleNode(xPath)
        If Not selectedNode Is Nothing AndAlso Not String.IsNullOrEmpty(selectedNode.InnerText) Then
            Return selectedNode.InnerText
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Runs the check on its own thread so that the network call does not block the timer callback.
    ''' The timer restarts straight away, not when the check has finished.
    ''' </summary>
    Public Sub CheckLicence()
        licencetimer.Stop()
        LicenceCheck = New Thread(AddressOf CheckLicenceThreaded)
        LicenceCheck.Start()
        licencetimer.Start()
    End Sub

    Public Sub CheckLicenceThreaded()


        ' Checks with a fresh TLLInterface, but reads the owner name and serial number from the
        ' instance held in tlli, which must already exist.
        Dim checkTlli As New TLLInterface(bytInitChunk, "LICENSING_PASSPHRASE_PLACEHOLDER", False)
        ' With no local licence nothing is checked and EPLicence.isValid keeps its current value.
        If Not checkTlli.MyLicense Is Nothing Then
            Dim activated As String = ""
            If checkTlli.MyLicense.IsDemo Then
                activated = checkTlli.ActivateTrial(tlli.MyLicense.OwnerName)
            Else
                activated = checkTlli.ActivateSerial(tlli.MyLicense.SerialNumber, "", "", "")
            End If
            logger.Info(activated)
            ' Outcomes are matched by exact reply text. Any reply not listed here falls through to
            ' the success branch below.
            If activated.Equals("Your license has been revoked. Please contact support.") Then
                'Call for Support ... our license has been revoked!
                EPLicence.isValid = False
                Exit Sub
            ElseIf activated.Equals("error|The remote name could not be resolved: 'licensing.example'") Then
                'Support Server could not be contacted ...
                licencConnectFail += 1
                ' The licence timer fires once a day, so each failed lookup counts as about one
                ' day. The 31st consecutive failure sets isValid to False. Before that, the log
                ' shows 30 minus the count; after 5 failures it reads "Days Remaining:25".
                If licencConnectFail > 30 Then
                    'Do some action here.. you could allow 1 day of functionality if it can't reach the server, or 3 days.... 
                    'The app will continue running but you may find that users can access all the features instead of just select few
                    'if the application cannot "phone home" - it is up to you to decide if you want to allow a grace period or not.
                    EPLicence.isValid = False
                    logger.Info("Unable to connect to licencing Server for 30 Days - Disabling Delay Unit")
                Else
                    logger.Info("Unable to connect to licencing Server - Currently in Grace Period - Days Remaining:" & CStr(30 - licencConnectFail))
                End If

                Exit Sub

            ElseIf activated.Equals("Your license expired.") Then
                'Call for Support ... our license has expired! 
                licencConnectFail = 0
                EPLicence.isValid = False
                Exit Sub
            ElseIf activated.Equals("Trial version has expired.") Then
                'Call for Support ... our license has expired! 
                licencConnectFail = 0
                EPLicence.isValid = False
                Exit Sub
            End If
            ' Reaching this line means the reply matched none of the failure texts above.
            licencConnectFail = 0
            'All OK, if expiration is enabled as part of licensing 
            If Not checkTlli.MyLicense Is Nothing Then
                If (checkTlli.MyLicense.ExpirationDateEnabled Or checkTlli.MyLicense.IsDemo) Then
                    If Date.UtcNow <> Date.Parse(checkTlli.MyLicense.ExpirationDate) Then
                        EPLicence.isValid = True
                    Else
                        EPLicence.isValid = False
                    End If
                Else
                    EPLicence.isValid = True
                End If
                EPLicence.isValid = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Drops any existing link and opens a new one to port 93 on the local host. It runs first on
    ''' AxiaGPIOThread and then again 5000 ms after each disconnect or socket error, so the link
    ''' keeps retrying for as long as failures keep arriving.
    ''' </summary>
    Public Sub StartAxiaGPIO()
        If Not axiagpio Is Nothing Then
            axiagpio.Disconnect()
            axiagpio = Nothing
        End If


        axiagpio = New TCPConnection("127.0.0.1", 93)
        ' All four events of the new connection go to the handlers below. Each handler reads the
        ' axiagpio field.
        AddHandler axiagpio.Connected, AddressOf AxiaGpioConnected
        AddHandler axiagpio.Disconnected, AddressOf AxiaGpioDisconnected
        AddHandler axiagpio.SockError, AddressOf AxiaGpioSocketError
        AddHandler axiagpio.DataReceived, AddressOf AxiaGpioDataReceived
        axiagpio.Connect()
    End Sub

    ''' <summary>
    ''' Records the link on AxiaGpioObj, then sends one batch of CRLF-separated commands: LOGIN,
    ''' VER, ADD GPI, ADD GPO, CFG GPO, SRC, DST, MTR and SET. Their replies are parsed by
    ''' AxiaGpioDataReceived, which fills the lists above.
    ''' </summary>
    Public Sub AxiaGpioConnected(sender As TCPConnection)
        AxiaGpioObj.AxiaConnected = True
        AxiaGpioObj.connection = axiagpio
        logger.Info("Axia GPIO Connected")
        axiagpio.SendData(vbCrLf & "LOGIN user" & vbCrLf & "VER" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf & "CFG GPO" & vbCrLf & "SRC" & vbCrLf & "DST" & vbCrLf & "MTR" & vbCrLf & "SET" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Empties only the GPI and GPO lists; sources, destinations and meters are kept. The reconnect
    ''' goes through Execute and is not awaited, so this handler returns at once and StartAxiaGPIO
    ''' runs about 5 seconds later.
    ''' </summary>
    Public Sub AxiaGpioDisconnected(sender As TCPConnection)
        AxiaGpioObj.AxiaConnected = False
        logger.Error("Axia GPIO Disconnected")
        gpilist.Clear()
        gpolist.Clear()
        Execute(AddressOf StartAxiaGPIO, 5000)
    End Sub

    ''' <summary>
    ''' Socket errors take the same path as a disconnect: clear GPI and GPO, then reconnect after
    ''' 5000 ms.
    ''' </summary>
    Public Sub AxiaGpioSocketError(sender As String)
        logger.Error("Axia Socket Error - " & sender)
        gpilist.Clear()
        gpolist.Clear()
        Execute(AddressOf StartAxiaGPIO, 5000)
    End Sub

    ''' <summary>
    ''' Splits each received chunk into lines. Every non-empty line is broadcast to web clients as
    ''' {"axiamsg": line} and then routed by keyword. Test order matters: "CFG GPO 3 ..." also
    ''' contains "GPO ", so it must be caught before the GPO branch. The tests are ordinal and
    ''' case-sensitive. An exception ends processing of the rest of the chunk without any log entry.
    ''' </summary>
    Public Sub AxiaGpioDataReceived(sender As TCPConnection, Data As String, ByVal BytesReceived As Long)
        Try
            logger.Info("AXIA Receieve - " & Data)

            ' Splits on both CR and LF, so "A\r\nB" yields "A", "", "B". The empty entries are
            ' skipped for broadcast and match no branch.
            Dim retarray() As String = Data.Split(New Char() {ControlChars.Cr, ControlChars.Cr, ControlChars.Lf})

            For i As Integer = 0 To retarray.Count - 1
                If Not retarray(i) Is "" Then
                    Dim jw = JsonConvert.SerializeObject(New With {.axiamsg = retarray(i)})
                    If Not http Is Nothing Then
                        http.BroadcastMessage(jw & vbCrLf)
                    End If
                End If
                ' Copies the version line's named values onto AxiaGpioObj. Any "/0" is removed
                ' from the NSRC value before it is stored.
                If retarray(i).Contains("VER LWRP") Then
                    AxiaGpioObj.ngpo = helpers.get_lwrpval(retarray(i), "NGPO")
                    AxiaGpioObj.ngpi = helpers.get_lwrpval(retarray(i), "NGPI")
                    AxiaGpioObj.nsrc = helpers.get_lwrpval(retarray(i), "NSRC").Replace("/0", "")
                    AxiaGpioObj.ndst = helpers.get_lwrpval(retarray(i), "NDST")
                    AxiaGpioObj.ver = helpers.get_lwrpval(retarray(i), "LWRP")
                    AxiaGpioObj.sys = helpers.get_lwrpval(retarray(i), "SYSV")
                ElseIf retarray(i).Contains("CFG GPO ") Then
                    UpdateGlobalCFGGPO(retarray(i))
                ElseIf retarray(i).Contains("DST ") Then
                    UpdateGlobalDST(retarray(i))
                ElseIf retarray(i).Contains("SRC ") Then
                    UpdateGlobalSRC(retarray(i))
                ElseIf retarray(i).Contains("GPI ") Then
                    UpdateGlobalGPI(retarray(i))
                ElseIf retarray(i).Contains("GPO ") Then
                    ProcessGPOMessage(retarray(i))
                ElseIf retarray(i).Contains("LVL ICH") Then
                    UpdateGlobalLVLICH(retarray(i))
                ElseIf retarray(i).Contains("LVL OCH") Then
                    UpdateGlobalLVLOCH(retarray(i))
                ElseIf retarray(i).Contains("MTR ICH") Then
                    UpdateGlobalMTRICH(retarray(i))
                ElseIf retarray(i).Contains("MTR OCH") Then
                    UpdateGlobalMTROCH(retarray(i))
                ElseIf retarray(i).Contains("SET IPCLK") Then
                    setConfig = ParseIpConfiguration(retarray(i))
                End If
            Next i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes the text after "CFG GPO " up to the first space as the id; for "CFG GPO 4 SRCA:..."
    ''' the id is "4". A line with no space after the id makes Left throw, and the catch drops it.
    ''' An unknown id creates a GPO with pin text "hhhhh", which a later GPO line replaces.
    ''' </summary>
    Public Sub UpdateGlobalCFGGPO(ByVal msg As String)
        Try
            msg = msg.Replace("CFG GPO ", "")
            Dim id As String = Left(msg, msg.IndexOf(" "))

            Dim res = gpolist.Find(Function(x) x.id = CInt(id))
            If Not res Is Nothing Then
                res.snakemode = helpers.get_lwrpquotes(msg, "SRCA")
            Else
                Dim mgpo As New AxiaGPO(id, "hhhhh")
                mgpo.snakemode = helpers.get_lwrpquotes(msg, "SRCA")
                gpolist.Add(mgpo)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ProcessGPOMessage has already removed "GPO ", so the Replace here only removes a further
    ''' occurrence. For "GPO 2 hhlhh", msg becomes "2 hhlhh", the id is "2" and the pins are the
    ''' last five characters, "hhlhh".
    ''' </summary>
    Public Sub UpdateGlobalGPO(ByVal msg As String)
        Try
            msg = msg.Replace("GPO ", "")
            Dim id As String = Left(msg, msg.IndexOf(" "))
            Dim pins As String = Right(msg, 5)

            Dim res = gpolist.Find(Function(x) x.id = CInt(id))
            If Not res Is Nothing Then
                res.pins = pins

            Else
                Dim mgpo As New AxiaGPO(id, pins)
                gpolist.Add(mgpo)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same parsing as the GPO case. "GPI 1 lhhhh" gives id "1" and pins "lhhhh", the last five
    ''' characters, whatever fields lie between them.
    ''' </summary>
    Public Sub UpdateGlobalGPI(ByVal msg As String)
        Try
            msg = msg.Replace("GPI ", "")
            Dim id As String = Left(msg, msg.IndexOf(" "))
            Dim pins As String = Right(msg, 5)
            Dim res = gpilist.Find(Function(x) x.id = CInt(id))
            If Not res Is Nothing Then
                res.pins = pins
            Else
                Dim mgpi As New AxiaGPI(id, pins)
                gpilist.Add(mgpi)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends the threshold lines again for every known source and destination. For source 3 with
    ''' the defaults, it sends "LVL ICH 3" and then "LVL ICH 3 CLIP.LEVEL:-100 CLIP.TIME:3000
    ''' LOW.LEVEL:-600 LOW.TIME:3000", each ending in CRLF. axiagpio must be set.
    ''' </summary>
    Public Sub UpdateLVLCheck()
        For i As Integer = 0 To srclist.Count - 1
            axiagpio.SendData(String.Format("LVL ICH {0}{1}LVL ICH {2} CLIP.LEVEL:{3} CLIP.TIME:{4} LOW.LEVEL:{5} LOW.TIME:{6}{7}", srclist.Item(i).id, vbCrLf, srclist.Item(i).id, clipLevel, clipTime, lowLevel, lowTime, vbCrLf))
        Next
        For i As Integer = 0 To dstlist.Count - 1
            axiagpio.SendData(String.Format("LVL OCH {0}{1}LVL OCH {2} CLIP.LEVEL:{3} CLIP.TIME:{4} LOW.LEVEL:{5} LOW.TIME:{6}{7}", dstlist.Item(i).id, vbCrLf, dstlist.Item(i).id, clipLevel, clipTime, lowLevel, lowTime, vbCrLf))
        Next

    End Sub


    ''' <summary>
    ''' Updates a source by id or appends it. Only newly seen ids get threshold lines here. srclist
    ''' survives a reconnect, so known sources are not sent them again; UpdateLVLCheck sends them
    ''' for all. If any value conversion fails, the catch drops the whole line.
    ''' </summary>
    Public Sub UpdateGlobalSRC(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "SRC")
            Dim multicast As String = helpers.get_lwrpquotes(msg, "RTPA")
            Dim name As String = helpers.get_lwrpquotes(msg, "PSNM")
            Dim enabled As Boolean = helpers.get_lwrpval(msg, "RTPE")
            Dim ingn As Integer = helpers.get_lwrpval(msg, "INGN")
            Dim nchn As Integer = helpers.get_lwrpval(msg, "NCHN")
            ' A missing RTPP value is stored as 0 instead of failing the CInt conversion.
            Dim rtpp As Integer? = If(String.IsNullOrEmpty(helpers.get_lwrpval(msg, "RTPP")), 0, CInt(helpers.get_lwrpval(msg, "RTPP")))
            Dim txto As Integer = helpers.get_lwrpval(msg, "TXTO")
            Dim res = srclist.Find(Function(x) x.id = CInt(id))
            If Not res Is Nothing Then

                res.id = CInt(id)
                ' On update, a multicast value that is not a valid IP address is stored as "". A
                ' new source stores the raw RTPA text.
                res.multicast = If(IPAddress.TryParse(multicast, Nothing), multicast, "")
                res.name = name
                res.enabled = enabled
                res.ingn = ingn
                res.nchn = nchn
                res.rtpp = rtpp
                res.txto = txto


            Else
                axiagpio.SendData(String.Format("LVL ICH {0}{1}LVL ICH {2} CLIP.LEVEL:{3} CLIP.TIME:{4} LOW.LEVEL:{5} LOW.TIME:{6}{7}", id, vbCrLf, id, clipLevel, clipTime, lowLevel, lowTime, vbCrLf))
                Dim msrc As New AxiaSource(CInt(id), enabled, multicast, name, ingn, nchn, txto, rtpp)
                srclist.Add(msrc)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For a message such as "LVL ICH 12.L ...", the id is the text before the dot ("12"). prefix
    ''' "LVL ICH 12." has 11 characters, so Mid at position 12 gives "L". The value text is then
    ''' tested for LOW or CLIP to pick the field. Under Option Compare Text, LR = "L" also matches
    ''' "l".
    ''' </summary>
    Public Sub UpdateGlobalLVLICH(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "LVL ICH")
            ' If the number text has no dot, IndexOf gives -1, Left throws, and the catch drops
            ' the line.
            id = Left(id, id.IndexOf("."))

            Dim res = lvlich.Find(Function(x) x.id = CInt(id))

            If Not res Is Nothing Then

                Dim prefix = "LVL ICH " & CInt(id) & "."
                Dim LR = Mid(msg, prefix.Length + 1, 1)
                Dim value = helpers.get_num(msg, "LVL ICH " & id & "." & LR)

                If LR = "L" Then
                    If value.Contains("LOW") Then
                        res.l_low = value
                    ElseIf value.Contains("CLIP") Then
                        res.l_clip = value
                    End If
                ElseIf LR = "R" Then
                    If value.Contains("LOW") Then
                        res.r_low = value
                    ElseIf value.Contains("CLIP") Then
                        res.r_clip = value
                    End If
                End If

            Else
                ' A new entry is filled by the same L/R and LOW/CLIP rules before it is appended,
                ' so the first line for an id is not lost.
                Dim _resp As New AxiaLVLICH(id)

                Dim prefix = "LVL ICH " & CInt(id) & "."
                Dim LR = Mid(msg, prefix.Length + 1, 1)
                Dim value = helpers.get_num(msg, "LVL ICH " & id & "." & LR)

                If LR = "L" Then
                    If value.Contains("LOW") Then
                        _resp.l_low = value
                    ElseIf value.Contains("CLIP") Then
                        _resp.l_clip = value
                    End If
                ElseIf LR = "R" Then
                    If value.Contains("LOW") Then
                        _resp.r_low = value
                    ElseIf value.Contains("CLIP") Then
                        _resp.r_clip = value
                    End If
                End If
                lvlich.Add(_resp)

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same parsing as UpdateGlobalLVLICH, applied to output channels and the lvloch list.
    ''' </summary>
    Public Sub UpdateGlobalLVLOCH(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "LVL OCH")
            id = Left(id, id.IndexOf("."))

            Dim res = lvloch.Find(Function(x) x.id = CInt(id))

            If Not res Is Nothing Then

                Dim prefix = "LVL OCH " & CInt(id) & "."
                Dim LR = Mid(msg, prefix.Length + 1, 1)
                Dim value = helpers.get_num(msg, "LVL OCH " & id & "." & LR)
                If LR = "L" Then
                    If value.Contains("LOW") Then
                        res.l_low = value
                    ElseIf value.Contains("CLIP") Then
                        res.l_clip = value
                    End If
                ElseIf LR = "R" Then
                    If value.Contains("LOW") Then
                        res.r_low = value
                    ElseIf value.Contains("CLIP") Then
                        res.r_clip = value
                    End If
                End If
            Else
                Dim _resp As New AxiaLVLOCH(id)

                Dim prefix = "LVL OCH " & CInt(id) & "."
                Dim LR = Mid(msg, prefix.Length + 1, 1)
                Dim value = helpers.get_num(msg, "LVL OCH " & id & "." & LR)
                If LR = "L" Then
                    If value.Contains("LOW") Then
                        _resp.l_low = value
                    ElseIf value.Contains("CLIP") Then
                        _resp.l_clip = value
                    End If
                ElseIf LR = "R" Then
                    If value.Contains("LOW") Then
                        _resp.r_low = value
                    ElseIf value.Contains("CLIP") Then
                        _resp.r_clip = value
                    End If
                End If
                lvloch.Add(_resp)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Peak values follow "PEEK:" as left:right; "... PEEK:-120:-130" stores left -120 and right
    ''' -130. A line with no "PEEK:" or no second value throws on the index, and the catch drops it.
    ''' Both values are converted implicitly to Integer.
    ''' </summary>
    Public Sub UpdateGlobalMTRICH(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "MTR ICH")
            Dim res = mtrich.Find(Function(x) x.id = CInt(id))
            Dim PeakMeter As String = msg.Split(New String() {"PEEK:"}, StringSplitOptions.None)(1).Trim()
            Dim Values As String() = PeakMeter.Split(":")

            Dim LeftValue As Integer = Values(0)
            Dim RightValue As Integer = Values(1)

            If Not res Is Nothing Then
                res.left = LeftValue
                res.right = RightValue
            Else
                Dim addMTRICH As New AxiaMTRICH(CInt(id))
                addMTRICH.left = LeftValue
                addMTRICH.right = RightValue

                mtrich.Add(addMTRICH)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same parsing as UpdateGlobalMTRICH, applied to output channels and the mtroch list.
    ''' </summary>
    Public Sub UpdateGlobalMTROCH(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "MTR OCH")
            Dim res = mtroch.Find(Function(x) x.id = CInt(id))
            Dim PeakMeter As String = msg.Split(New String() {"PEEK:"}, StringSplitOptions.None)(1).Trim()
            Dim Values As String() = PeakMeter.Split(":")

            Dim LeftValue As Integer = Values(0)
            Dim RightValue As Integer = Values(1)

            If Not res Is Nothing Then
                res.left = LeftValue
                res.right = RightValue
            Else
                Dim addMTROCH As New AxiaMTROCH(CInt(id))
                addMTROCH.left = LeftValue
                addMTROCH.right = RightValue

                mtroch.Add(addMTROCH)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Output gain comes from OUGN, falls back to INGN, and is 0 when neither is numeric; the
    ''' result is stored in ougn. BUFF becomes a Double, or stays Nothing when it is missing or not
    ''' numeric.
    ''' </summary>
    Public Sub UpdateGlobalDST(ByVal msg As String)
        Try
            Dim id As String = helpers.get_num(msg, "DST")
            Dim address As String = helpers.get_lwrpquotes(msg, "ADDR")
            Dim name As String = helpers.get_lwrpquotes(msg, "NAME")
            Dim ougn As String = helpers.get_lwrpval(msg, "OUGN")
            Dim ingn As Integer

            If Not String.IsNullOrEmpty(ougn) AndAlso IsNumeric(ougn) Then
                ingn = CInt(ougn)
            Else
                Dim tempIngn As String = helpers.get_lwrpval(msg, "INGN")
                If Not String.IsNullOrEmpty(tempIngn) AndAlso IsNumeric(tempIngn) Then
                    ingn = CInt(tempIngn)
                Else
                    ingn = 0
                End If
            End If

            Dim nchn As Integer = helpers.get_lwrpval(msg, "NCHN")
            Dim bufferValue As Double? = Nothing
            Dim tempBuff = helpers.get_lwrpval(msg, "BUFF")

            If Not String.IsNullOrEmpty(tempBuff) AndAlso IsNumeric(tempBuff) Then
                bufferValue = CDbl(tempBuff)
            End If

            Dim res = dstlist.Find(Function(x) x.id = CInt(id))
            If Not res Is Nothing Then
                Dim pattern As String = "(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3})\<(.*?)\>"
                Dim addrMatch As Match = Regex.Match(address, pattern)

                If addrMatch.Success Then
                    Dim ipText As String = addrMatch.Groups(1).Value
                    Dim name2 As String = addrMatch.Groups(2).Value

                    If IPAddress.TryParse(ipText, Nothing) Then
                        res.multicast = ipText
                        res.dstname = name2
                    End If
                Else
                    ' Text that does not match the pattern is stored whole as the multicast value,
                    ' and dstname is cleared.
                    res.multicast = address
                    res.dstname = ""

                End If

                res.id = CInt(id)
                res.name = name
                res.ougn = ingn
                res.nchn = nchn
                res.buff = bufferValue
            Else
                ' For a new destination, address is replaced by the IP part only when the pattern
                ' and TryParse both succeed; otherwise the raw ADDR text is kept and dstname stays
                ' "".
                Dim item = ""
                Dim pattern2 As String = "(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3})\<(.*?)\>"
                Dim match2 As Match = Regex.Match(address, pattern2)
                If match2.Success Then
                    Dim ipText As String = match2.Groups(1).Value
                    Dim name2 As String = match2.Groups(2).Value

                    If IPAddress.TryParse(ipText, Nothing) Then
                        address = ipText
                        item = name2
                    End If
                End If

                ' Only newly seen destinations get threshold lines here, in the same format
                ' UpdateLVLCheck uses.
                axiagpio.SendData(String.Format("LVL OCH {0}{1}LVL OCH {2} CLIP.LEVEL:{3} CLIP.TIME:{4} LOW.LEVEL:{5} LOW.TIME:{6}{7}", id, vbCrLf, id, clipLevel, clipTime, lowLevel, lowTime, vbCrLf))
                Dim mdst As New AxiaDestination(CInt(id), address, name, ingn, nchn, bufferValue)
                mdst.dstname = item
                dstlist.Add(mdst)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replace removes every "GPO " in the line, not just the prefix, before UpdateGlobalGPO parses
    ''' the id and pins.
    ''' </summary>
    Public Sub ProcessGPOMessage(ByVal msg As String)

        Try

            msg = msg.Replace("GPO ", "")
            UpdateGlobalGPO(msg)

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Stops and starts the service on a separate thread so the caller is not blocked while the
    ''' service restarts.
    ''' </summary>
    Public Sub Restart()
        Dim startrestart As New Thread(AddressOf RestartThread)
        startrestart.Start()
    End Sub


    ''' <summary>
    ''' OnStart(Nothing) skips the delaystart loop because args is Nothing.
    ''' </summary>
    Public Sub RestartThread()
        OnStop()
        OnStart(Nothing)
    End Sub


    ''' <summary>
    ''' Stops the timers, the web server, the port 93 link and the advertisement client, and
    ''' disposes the database last, because the web server and licence code use it. Each field used
    ''' here must be set; one that is Nothing throws and the steps after it do not run.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' add code here to do any tear-down processing for your service
        licencetimer.Stop()
        logpurge.Stop()
        http.Stop()
        HTTPThread.Abort()
        HTTPThread = Nothing
        axiagpio.Disconnect()
        axiagpio.Dispose()
        AxiaGPIOThread.Abort()
        AxiaGPIOThread = Nothing
        advd.stop_receive = True
        advd.Dispose()
        advd = Nothing
        db.Dispose()

    End Sub

    ''' <summary>
    ''' Loads the existing Settings.xml, updates each known node from the current values or appends
    ''' it under globalSettings when missing, rebuilds the mail groups, and saves. The file,
    ''' mailsettings and EPLicence must already exist. Http's SaveSettings event, StartHttp and
    ''' ParseIpConfiguration all call this.
    ''' </summary>
    Public Sub SaveSettings()
        Dim xdoc As New XmlDocument
        xdoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
        Dim settingNode As XmlNode = xdoc.SelectSingleNode("/configuration/globalSettings/webPort")
        If Not settingNode Is Nothing Then
            ' webPort is only updated when its node exists; unlike the other settings, it is not
            ' appended when missing.
            xdoc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = WebPort
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/webPortInterface")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = WebPortInterface
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webPortInterface", WebPortInterface, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/password")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = EPLicence.loginpassword
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("password", EPLicence.loginpassword, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/clipLevel")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = clipLevel
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("clipLevel", clipLevel, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/clipTime")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = clipTime
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("clipTime", clipTime, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/lowLevel")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = lowLevel
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("lowLevel", lowLevel, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/lowTime")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = lowTime
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("lowTime", lowTime, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/axiaBindAddress")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = AxiaBind
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("axiaBindAddress", AxiaBind, xdoc))
        End If

        Dim mailServerNode As XmlNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailServer")
        If Not mailServerNode Is Nothing Then
            ' The mail values come from mailsettings.Server, which Http can change, not from the
            ' mailServer fields.
            mailServerNode.InnerText = mailsettings.Server.server
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailServer", mailsettings.Server.server, xdoc))
        End If

        Dim mailPortNode As XmlNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailPort")
        If Not mailPortNode Is Nothing Then
            mailPortNode.InnerText = mailsettings.Server.port
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailPort", mailsettings.Server.port, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailAuth")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = mailsettings.Server.auth
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailAuth", mailsettings.Server.auth, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailUser")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = mailsettings.Server.user
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailUser", mailsettings.Server.user, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailPass")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = mailsettings.Server.pass
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailPass", mailsettings.Server.pass, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/mailFrom")
        If Not settingNode Is Nothing Then
            settingNode.InnerText = mailsettings.Server.mailfrom
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("mailFrom", mailsettings.Server.mailfrom, xdoc))
        End If

        ' When http is Nothing, the stored theme is kept. The enum is written as its number, which
        ' LoadSettings reads back with CInt.
        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/webTheme")
        If Not settingNode Is Nothing Then
            If Not http Is Nothing Then
                xdoc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText = http.cssTheme
            End If
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webTheme", "0", xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText = keepsLogsForDays
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("keepsLogsForDays", keepsLogsForDays, xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/useSSL")
        If Not settingNode Is Nothing Then
            ' Booleans are written as "True" or "False", which LoadSettings reads back with CBool.
            xdoc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = useSSL
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useSSL", False, xdoc))
        End If
        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/sslCertPath")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = sslCertPath
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPath", "", xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/sslCertPass")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = sslCertPass
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPass", "", xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText = syslogEnabled
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogEnabled", "false", xdoc))
        End If

        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText = syslogServer
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", xdoc))
        End If
        settingNode = xdoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort")
        If Not settingNode Is Nothing Then
            xdoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText = syslogPort
        Else
            xdoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemotePort", "514", xdoc))
        End If


        ' Every old mailGroup node is removed, and the groups are written again in mailGroups
        ' order, each with name, guid and its addresses. The mailGroups element must exist;
        ' CreateSettings creates it empty.
        Dim nodelist As XmlNodeList = xdoc.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
        Dim mailGroupsNode = xdoc.SelectSingleNode("configuration/globalSettings/mailGroups")
        For i As Integer = 0 To nodelist.Count - 1
            mailGroupsNode.RemoveChild(nodelist(i))
        Next

        For i As Integer = 0 To mailGroups.Count - 1
            Dim tMailGroup As XmlNode = xdoc.CreateNode("element", "mailGroup", "")
            tMailGroup.AppendChild(CreateSetting("name", mailGroups(i).groupname, xdoc))
            tMailGroup.AppendChild(CreateSetting("guid", mailGroups(i)._guid, xdoc))
            Dim tAddresses As XmlNode = xdoc.CreateNode("element", "addresss", "")

            For i2 As Integer = 0 To mailGroups(i).address.Count - 1
                tAddresses.AppendChild(CreateSetting("address", mailGroups(i).address(i2), xdoc))
            Next
            tMailGroup.AppendChild(tAddresses)
            mailGroupsNode.AppendChild(tMailGroup)
        Next

        xdoc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
    End Sub


    ''' <summary>
    ''' Writes a new Settings.xml containing the defaults for each setting that LoadSettings reads
    ''' without checking. The empty mailGroups element lets SaveSettings find the node to fill
    ''' later.
    ''' </summary>
    Public Sub CreateSettings()
        Dim xdoc As New XmlDocument
        xdoc.AppendChild(xdoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing))

        Dim configurationNodeRoot As XmlNode = xdoc.CreateNode("element", "configuration", "")
        xdoc.AppendChild(configurationNodeRoot)
        Dim globalsettings As XmlNode = xdoc.CreateNode("element", "globalSettings", "")
        configurationNodeRoot.AppendChild(globalsettings)
        globalsettings.AppendChild(CreateSetting("password", "DEFAULT_PASSWORD_PLACEHOLDER", xdoc))
        globalsettings.AppendChild(CreateSetting("websocketPort", "8090", xdoc))
        globalsettings.AppendChild(CreateSetting("webPort", "80", xdoc))
        globalsettings.AppendChild(CreateSetting("clipLevel", "-50", xdoc))
        globalsettings.AppendChild(CreateSetting("clipTime", "1000", xdoc))
        globalsettings.AppendChild(CreateSetting("lowLevel", "-800", xdoc))
        globalsettings.AppendChild(CreateSetting("lowTime", "1000", xdoc))
        globalsettings.AppendChild(CreateSetting("webTheme", "0", xdoc))
        globalsettings.AppendChild(CreateSetting("mailServer", "127.0.0.1", xdoc))
        globalsettings.AppendChild(CreateSetting("mailPort", "25", xdoc))
        globalsettings.AppendChild(CreateSetting("mailAuth", "false", xdoc))
        globalsettings.AppendChild(CreateSetting("mailUser", "user", xdoc))
        globalsettings.AppendChild(CreateSetting("mailPass", "password", xdoc))
        globalsettings.AppendChild(CreateSetting("mailFrom", "", xdoc))
        globalsettings.AppendChild(CreateSetting("mailGroups", "", xdoc))
        globalsettings.AppendChild(CreateSetting("keepsLogsForDays", "14", xdoc))
        globalsettings.AppendChild(CreateSetting("useSSL", "false", xdoc))
        globalsettings.AppendChild(CreateSetting("sslCertPath", "", xdoc))
        globalsettings.AppendChild(CreateSetting("sslCertPass", "", xdoc))
        globalsettings.AppendChild(CreateSetting("syslogEnabled", "false", xdoc))
        globalsettings.AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", xdoc))
        globalsettings.AppendChild(CreateSetting("syslogRemotePort", "514", xdoc))
        globalsettings.AppendChild(CreateSetting("axiaBindAddress", "127.0.0.1", xdoc))

        xdoc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
    End Sub

    ''' <summary>
    ''' Splits on spaces and keeps only tokens with exactly one colon. "VER LWRP:1.4 NGPI:8" sets
    ''' LWRP to 1.4 and NGPI to 8; the lone "VER" token is skipped. Unknown keys are ignored. Key
    ''' matching is case-insensitive under Option Compare Text. Double.Parse uses the current
    ''' culture.
    ''' </summary>
    Public Function ParseAsciiString(ByVal input As String) As VERConfiguration
        Dim config As New VERConfiguration()

        Dim keyValuePairs As String() = input.Split(" "c)
        For Each pair As String In keyValuePairs
            Dim parts As String() = pair.Split(":"c)
            If parts.Length = 2 Then
                Dim key As String = parts(0)
                Dim value As String = parts(1).Replace("""", "") ' Remove double quotes from string values

                Select Case key
                    Case "VER"
                        config.VER = value
                    Case "LWRP"
                        config.LWRP = Double.Parse(value)
                    Case "DEVN"
                        config.DEVN = value
                    Case "NSRC"
                        config.NSRC = Integer.Parse(value)
                    Case "NDST"
                        config.NDST = Integer.Parse(value)
                    Case "NGPI"
                        config.NGPI = Integer.Parse(value)
                    Case "NGPO"
                        config.NGPO = Integer.Parse(value)
                    Case "SVER"
                        config.SVER = Double.Parse(value)
                End Select
            End If
        Next

        Return config
    End Function

    ''' <summary>
    ''' Splits on spaces that are followed by an even number of quotes, meaning spaces outside
    ''' quoted text. So SET NIC_NAME:"Local Area" LWCLK_MODE:1 becomes "SET", NIC_NAME:"Local Area"
    ''' and "LWCLK_MODE:1". Only the text between the first and second colon is kept as the value.
    ''' </summary>
    Public Function ParseIpConfiguration(ByVal input As String) As SetConfiguration
        Dim config As New SetConfiguration()

        ' Split the input string by the spaces outside quoted values
        Dim settings As String() = Text.RegularExpressions.Regex.Split(input, " (?=(?:[^""]*""[^""]*"")*[^""]*$)")

        For Each setting As String In settings
            ' A token other than "SET" that has no colon makes pairParts(1) throw. The caller's
            ' catch then drops the whole line.
            If setting = "SET" Then Continue For

            ' Split the key-value pair
            Dim pairParts As String() = setting.Split(":"c)

            ' Extract the key and value
            Dim key As String = pairParts(0).Trim()
            Dim value As String = pairParts(1).Trim(""""c) ' Remove double quotes

            ' Assign the value to the appropriate property based on the key
            Select Case key
                Case "IPCLK_ADDR"
                    config.IPCLK_ADDR = value
                Case "ADIP"
                    config.ADIP = value
                Case "NIC_IPADDR"
                    config.NIC_IPADDR = value
                    ' A changed NIC address is saved to Settings.xml at once, on the receive path
                    ' of the socket. An unchanged address does not trigger a save.
                    If Not AxiaBind = value Then
                        AxiaBind = value
                        SaveSettings()
                    Else
                        AxiaBind = value
                    End If

                Case "NIC_NAME"
                    config.NIC_NAME = value
                Case "PTP_DOM"
                    config.PTP_DOM = CInt(value)
                Case "RTP_IP_TOS"
                    config.RTP_IP_TOS = CInt(value)
                Case "LWCLK_MODE"
                    config.LWCLK_MODE = CInt(value)
            End Select
        Next

        Return config
    End Function

    ''' <summary>
    ''' Returns a detached element with its text set. The caller chooses where to append it.
    ''' </summary>
    Public Function CreateSetting(elementname As String, innertext As String, doc As XmlDocument) As XmlElement
        Dim setting As Xml.XmlElement = doc.CreateElement(elementname)
        setting.InnerText = innertext
        Return setting
    End Function

    ''' <summary>
    ''' Runs on HTTPThread. When no certificate loads, it forces plain HTTP and marks every stored
    ''' certificate inactive; TryLoadCert marks the one it loads as active. Handlers are wired
    ''' before Start so no event is missed. SaveSettings runs first so the file records the useSSL
    ''' value actually used.
    ''' </summary>
    Public Sub StartHttp()

        sslcert = TryLoadCert()
        If sslcert Is Nothing Then
            useSSL = False
            Dim colcert As LiteDB.LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
            colcert.EnsureIndex(Function(x) x._guid)
            For Each result In colcert.FindAll
                result.isActive = False
                colcert.Update(result)
            Next
        Else
            useSSL = True
        End If

        http = New Http(logger, WebPort, WebPortInterface, mailsettings, Me, AxiaGpioObj, useSSL, sslcert) With {.db = db, .EPLicence = EPLicence, .cssTheme = CType(webTheme, Http.bootstrapTheme), .websocketport = websocketPort}
        AddHandler http.SaveSettings, AddressOf SaveSettings

        AddHandler http.WebSocketClientConnected, AddressOf LWRPStatsServer.OnConnected
        AddHandler http.WebSocketClientDisconnected, AddressOf LWRPStatsServer.OnDisconnected
        SaveSettings()
        http.Start()


    End Sub

    ''' <summary>
    ''' Sends the text unchanged unless it is empty or no connection object exists. VB And evaluates
    ''' both sides, but neither side can throw here.
    ''' </summary>
    Public Sub UpdateAxia(ByVal msg As String)

        If Not msg = "" And Not axiagpio Is Nothing Then
            axiagpio.SendData(msg)
        End If


    End Sub

    ''' <summary>
    ''' Collects every address of every group, keeping duplicates, into one message sent on a
    ''' background thread. Nothing is sent when mailsettings is Nothing or there are no addresses.
    ''' </summary>
    Public Sub SendMail(ByVal subject As String, Optional ByVal msgbody As String = "")
        Dim emailaddresses As List(Of String) = New List(Of String)
        If mailsettings Is Nothing Then
            Return
        End If
        For i As Integer = 0 To mailsettings.emailGroups.Count - 1
            For ie As Integer = 0 To mailsettings.emailGroups.Item(i).address.Count - 1
                emailaddresses.Add(mailsettings.emailGroups.Item(i).address.Item(ie))
            Next
        Next
        If emailaddresses.Count > 0 Then
            Dim EmailMessage = New EmailMessage(mailsettings.Server.server, mailsettings.Server.port, emailaddresses, mailsettings.Server.mailfrom, msgbody, subject) With {.auth = mailsettings.Server.auth, .username = mailsettings.Server.user, .password = mailsettings.Server.pass}
            mailSend = New Thread(AddressOf SendEmailThread)
            mailSend.Start(EmailMessage)
        End If
    End Sub

    ''' <summary>
    ''' msg is typed as Object, so server, port, auth, username, password and msg are resolved by
    ''' late binding at run time. A renamed EmailMessage member fails only when a mail is sent.
    ''' Failures are logged at Debug, and the client is disposed either way.
    ''' </summary>
    Public Sub SendEmailThread(ByVal msg As Object)
        Dim client As New MailKit.Net.Smtp.SmtpClient

        Try
            client.Connect(msg.server, CInt(msg.port))
            If msg.auth Then client.Authenticate(msg.username, msg.password)
            client.Send(msg.msg)
            client.Disconnect(True)
        Catch ex As Exception
            logger.Debug("Main Thread Email Send - " & ex.ToString)

        End Try
        client.Dispose()

    End Sub
    ''' <summary>
    ''' Stops the timer while purging. It scans the logs folder and its immediate subfolders. If the
    ''' logs folder is missing, GetDirectories throws and the purge is skipped. The timer is started
    ''' again in either case.
    ''' </summary>
    Public Sub CheckLogPurge()
        logpurge.Stop()
        Try
            Dim logPath As String = My.Application.Info.DirectoryPath & "\logs"

            'Start with the top directory

            Dim topdirectory As String() = System.IO.Directory.GetDirectories(logPath)
            CheckLogPurgeDirectory(logPath, keepsLogsForDays, "Log Purge")
            For Each d As String In topdirectory
                CheckLogPurgeDirectory(d, keepsLogsForDays, "Log Purge")
            Next

        Catch ex As Exception

        End Try
        logpurge.Start()
    End Sub

    ''' <summary>
    ''' Deletes files whose creation time is more than keepForDays ago, measured in fractional days
    ''' of local time. With 14, a file 14.5 days old is deleted and one exactly 14.0 days old is
    ''' kept. A failed delete is logged and the loop goes on.
    ''' </summary>
    Public Sub CheckLogPurgeDirectory(direct As String, keepForDays As Integer, str As String)

        Try
            Dim dinfo As DirectoryInfo = New DirectoryInfo(direct)
            'Get all the files
            For Each logFile As FileInfo In dinfo.GetFiles()
                If (DateAndTime.Now - logFile.CreationTime).TotalDays > keepForDays Then
                    logger.Info(str & " - Deleting " & logFile.Name)
                    Try
                        logFile.Delete()

                    Catch ex As Exception
                        logger.Info(str & " - Deleting " & logFile.Name & " error " & ex.ToString)
                    End Try
                End If
            Next
        Catch ex As Exception
            logger.Info("Log Purge - Deleting " & ex.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Order: timers, licence, mail, the Licence object, settings fields, then shared objects, and
    ''' finally the two worker threads. Handlers are added on every call, including a Restart.
    ''' </summary>
    Public Sub LoadSettings()


        AddHandler logpurge.Elapsed, AddressOf CheckLogPurge
        ' 1000 * 60 * 60 * 24 = 86,400,000 ms, one day.
        logpurge.Interval = 1000 * 60 * 60 * 24
        logpurge.Enabled = True
        logpurge.Start()

        AddHandler licencetimer.Elapsed, AddressOf CheckLicence
        licencetimer.Interval = 1000 * 60 * 60 * 24
        ' The licence timer stays off until the licence state below decides whether daily checks
        ' are needed.
        licencetimer.Enabled = False
        licencetimer.Stop()

        ' If no licence is loaded yet, a licence.lic file in the program folder is registered.
        tlli = New TLLInterface(bytInitChunk, "LICENSING_PASSPHRASE_PLACEHOLDER", False)
        If tlli.MyLicense Is Nothing Then
            'do a search on the HWID and if we find a licence file with the same HWID... let's register it.... 

            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\licence.lic") Then
                tlli.Register(My.Application.Info.DirectoryPath & "\licence.lic")
            End If

        End If


        logger.Debug(JsonConvert.SerializeObject(tlli.HWID).ToString)
        logger.Debug(JsonConvert.SerializeObject(tlli.MyLicense).ToString)

        Dim doc As New XmlDocument
        doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
        GetMailGroups(doc)
        ' emailGroups is the mailGroups list itself, not a copy.
        mailsettings = New EmailSettings With {.emailGroups = mailGroups, .Server = New EmailServerSettings With {.mailfrom = mailFrom, .auth = mailAuth, .pass = mailPass, .port = mailPort, .server = mailServer, .user = mailUser}}
        EPLicence = New Licence(logger, db)
        ' The Licence events route notifications through SendMail and let Licence switch off the
        ' daily check.
        AddHandler EPLicence.sendEmail, Sub(subject As String, msgbody As String)
                                            SendMail(subject, Helpers.BuildNotificationBody(msgbody, "Broadcast Delay Service", WebPort))
                                        End Sub
        EPLicence.tlli = tlli
        AddHandler EPLicence.DisableCheckTimer, Sub()
                                                    licencetimer.Stop()
                                                    licencetimer.Enabled = False
                                                End Sub

        If Not tlli.MyLicense Is Nothing Then
            ' A licence with expiry or demo mode gets daily checks and is valid up to and
            ' including the parsed expiry instant. A licence without either is valid with no
            ' timer. Date.Parse uses the current culture.
            If (tlli.MyLicense.ExpirationDateEnabled Or tlli.MyLicense.IsDemo) Then
                licencetimer.Enabled = True

                licencetimer.Start()
                'check current date with the expiry date.
                If (Date.UtcNow = Date.Parse(tlli.MyLicense.ExpirationDate) Or Date.UtcNow < Date.Parse(tlli.MyLicense.ExpirationDate)) Then
                    EPLicence.isValid = True
                Else
                    EPLicence.isValid = False
                End If
            Else
                EPLicence.isValid = True
            End If
        Else
            ' With no licence, isValid is set only when the grace period is on. The daily check
            ' still runs.
            If EPLicence.isGracePeriodEnabled Then
                EPLicence.isValid = True
            End If
            licencetimer.Enabled = True
            licencetimer.Start()
        End If


        If Not doc.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
            WebPort = CInt(doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText)
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/websocketPort") Is Nothing Then
            websocketPort = CInt(doc.SelectSingleNode("/configuration/globalSettings/websocketPort").InnerText)
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/webPortInterface") Is Nothing Then
            WebPortInterface = doc.SelectSingleNode("/configuration/globalSettings/webPortInterface").InnerText
        End If

        ' These five nodes are read without a Nothing check, so a file that lacks any of them
        ' makes LoadSettings, and with it OnStart, throw.
        EPLicence.loginpassword = doc.SelectSingleNode("/configuration/globalSettings/password").InnerText
        lowLevel = doc.SelectSingleNode("/configuration/globalSettings/lowLevel").InnerText
        clipLevel = doc.SelectSingleNode("/configuration/globalSettings/clipLevel").InnerText
        lowTime = doc.SelectSingleNode("/configuration/globalSettings/lowTime").InnerText
        clipTime = doc.SelectSingleNode("/configuration/globalSettings/clipTime").InnerText
        If Not doc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays") Is Nothing Then
            ' The text is converted to Integer implicitly; text that is not numeric throws.
            keepsLogsForDays = doc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText
        End If


        If Not doc.SelectSingleNode("/configuration/globalSettings/useSSL") Is Nothing Then
            useSSL = CBool(doc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText)
        End If
        If Not doc.SelectSingleNode("/configuration/globalSettings/sslCertPath") Is Nothing Then
            sslCertPath = doc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText
        End If
        If Not doc.SelectSingleNode("/configuration/globalSettings/sslCertPass") Is Nothing Then
            sslCertPass = doc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText
        End If


        If Not doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") Is Nothing Then
            syslogServer = doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText
        End If
        If Not doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") Is Nothing Then
            syslogPort = doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText
        End If
        If Not doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") Is Nothing Then
            ' Read after the address and port so that the setter builds the appender for the
            ' configured host.
            syslogEnabled = CBool(doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText)
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/webTheme") Is Nothing Then
            webTheme = CInt(doc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText)
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/axiaBindAddress") Is Nothing Then
            AxiaBind = doc.SelectSingleNode("/configuration/globalSettings/axiaBindAddress").InnerText
        End If


        ' On first start axiagpio is still Nothing here. AxiaGpioConnected sets the real
        ' connection once the link is up.
        AxiaGpioObj = New AxiaGPIO(axiagpio)
        ' Listens on the client's default multicast group on all local interfaces.
        advd = New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Any)

        ' Decides useSSL once before the threads start; StartHttp runs the same check again on its
        ' own thread.
        sslcert = TryLoadCert()
        If sslcert Is Nothing Then useSSL = False

        ' Started last, once every field these threads read has been set.
        HTTPThread = New Thread(AddressOf StartHttp)
        HTTPThread.Start()

        AxiaGPIOThread = New Thread(AddressOf StartAxiaGPIO)
        AxiaGPIOThread.Start()


    End Sub

    ''' <summary>
    ''' Tries three sources in order. First, sslCertPath with all non-hex characters removed and
    ''' upper-cased is used as a thumbprint in LocalMachine\My; "ab cd:12" becomes "ABCD12". Second,
    ''' it is opened as a certificate file with sslCertPass. Third, it is used as the guid of a
    ''' stored record, loading cert\&lt;Filename&gt; with the decoded password and marking the
    ''' record active. If none succeeds, the result is Nothing.
    ''' </summary>
    Public Function TryLoadCert() As X509Certificate2
        Dim clientCertificate As X509Certificate2 = Nothing

        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)

        Try
            Dim thumbprint = Regex.Replace(sslCertPath, "[^\da-fA-F]", String.Empty).ToUpper
            Dim storecerts = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)
            If storecerts.Count > 0 Then
                Return storecerts(0)
            End If
        Catch
        End Try

        Try
            clientCertificate = New X509Certificate2(sslCertPath, sslCertPass)
            Return clientCertificate
        Catch
            Try
                Dim colcert As LiteDB.LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
                colcert.EnsureIndex(Function(x) x._guid)
                Dim storedCert As sslcertificates = colcert.FindOne(Function(x) x._guid.Equals(sslCertPath))
                If Not IsNothing(storedCert) Then
                    Dim filepath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "cert", storedCert.Filename)
                    clientCertificate = New X509Certificate2(filepath, PasswordHash.Decode(storedCert.Password))
                    storedCert.isActive = True
                    colcert.Update(storedCert)
                End If
                ' Still Nothing when no stored record matches the guid.
                Return clientCertificate
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Waits, then runs action. Callers do not await the returned task, so any exception from
    ''' action stays inside that task and does not reach the caller.
    ''' </summary>
    Public Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components is only created by designer code; when it is Nothing, only the base class
            ' is disposed.
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        ' Process entry point. It hands one LivewireService instance to the Service Control
        ' Manager.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New LivewireService()}

        ' Blocks until the service control manager stops the service.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LivewireWebService = New ServiceProcess.ServiceController
        '
        'LivewireWebService
        '
        Me.ServiceName = "LivewireWebService"

    End Sub

End Class
