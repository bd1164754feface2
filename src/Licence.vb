' Decides whether the program runs under a licence or a 30-day grace period, keeping the grace
' state in the first document of a LiteDB "graceperiod" collection whose fields pass through
' PasswordHash.Encode and Decode. Assigning tlli drives the flow: with a licence present it calls
' cancelGracePeriod, which stops the timer and resets the stored record, and without one it
' enables the grace period and feeds getDatabaseData into setInitialGracePeriod. That method loads
' or opens the window and, unless it is expired, starts a daily timer whose graceTimerElapsed
' handler marks the record expired once the end passes. Progress goes out through the sendEmail
' event, and Option Compare Text makes the "True"/"False" checks case-insensitive.
Option Compare Text
Imports LiteDB
Imports log4net
Imports System.Timers
Imports TreeksLicensingLibraryCore
Imports TreeksLicensingLibraryCore.TLLInterface

Public Class Licence
    Public _tlli As TLLInterface
    Public loginpassword As String = ""
    Public isValid As Boolean = False
    Public _disabletimer As Boolean = False
    Private _isGracePeriodEnabled As Boolean = False
    Private _gracePeriodStart As DateTime
    Private _gracePeriodEnd As DateTime
    Private _gracePeriodTime As TimeSpan = New TimeSpan(30, 0, 0, 0)
    ''' <summary>
    ''' Starts True, so isGracePeriodExpired reports True until one of the methods below overwrites
    ''' it.
    ''' </summary>
    Private _gracePeriodExpired As Boolean = True
    Private _hardwareID As String
    Private gTimer As Timer
    Private log As ILog
    Dim gracePeriodExpired As Boolean = False
    Private db As LiteDatabase

    ''' <summary>
    ''' Raised when a grace window is set, when it expires and on each daily check; this class only
    ''' raises it.
    ''' </summary>
    Public Event sendEmail(subject As String, msgbody As String)

    ReadOnly Property isGracePeriodExpired() As Boolean
        Get
            Return _gracePeriodExpired
        End Get
    End Property

    ReadOnly Property isGracePeriodEnabled() As Boolean
        Get
            Return _isGracePeriodEnabled
        End Get
    End Property

    ''' <summary>
    ''' End minus start, rounded to whole days: a window ending 30 days after its start gives "30
    ''' Days", and 29.6 days would also round to 30.
    ''' </summary>
    ReadOnly Property GetRemainingPeriod() As String

        Get
            Return Math.Round(_gracePeriodEnd.Subtract(_gracePeriodStart).TotalDays) & " Days"
        End Get

    End Property

    ''' <summary>
    ''' Called when the timer finds the window over; the record is flagged expired and not in grace,
    ''' so a later setInitialGracePeriod opens a new window but still reads isExpired as True and
    ''' starts no timer.
    ''' </summary>
    Public Sub updateGraceExpired()

        Dim gracePeriodCollection = db.GetCollection(Of gracePeriod)("graceperiod")
        ' EnsureIndex creates the _guid index only if it is missing, so repeating it in every
        ' method adds no duplicate.
        gracePeriodCollection.EnsureIndex(Function(x) x._guid)
        ' Indexing the query result with (0) yields the first document, or Nothing on an empty
        ' collection, which the check below relies on.
        Dim results As gracePeriod = gracePeriodCollection.FindAll()(0)
        If (results IsNot Nothing) Then

            ' setInitialGracePeriod compares the decoded text with these same literals, so the
            ' spellings must stay in step.
            results.isExpired = PasswordHash.Encode("True")
            results.isGracePeriod = PasswordHash.Encode("False")
            gracePeriodCollection.Update(results)

        Else

            log.[Error]("Unable to update Database with Grace Period Expired Data")


        End If

    End Sub

    ''' <summary>
    ''' The tlli setter passes this result straight to setInitialGracePeriod, where Nothing means no
    ''' stored record.
    ''' </summary>
    Public Function getDatabaseData() As gracePeriod

        Dim gracePeriodCollection = db.GetCollection(Of gracePeriod)("graceperiod")
        gracePeriodCollection.EnsureIndex(Function(x) x._guid)
        Dim result = gracePeriodCollection.FindAll
        Dim itemCount As Integer = result.Count()
        If itemCount > 0 Then
            Return result(0)
        Else
            Return Nothing
        End If
    End Function

    Public Property tlli() As TLLInterface
        Get
            Return _tlli
        End Get
        Set(ByVal value As TLLInterface)
            _tlli = value
            _hardwareID = _tlli.HWID.ActualHardwareID(False).ToString()
            ' _isGracePeriodEnabled is set before setInitialGracePeriod because that method does
            ' nothing while it is False; _tlli is already stored above so the methods called here
            ' can read it.
            If _tlli.MyLicense IsNot Nothing Then
                _isGracePeriodEnabled = False
                cancelGracePeriod()
            Else
                _isGracePeriodEnabled = True
                setInitialGracePeriod(getDatabaseData())
            End If
        End Set
    End Property

    Public Event DisableCheckTimer()
    Public Sub New(log As ILog, db As LiteDB.LiteDatabase)
        MyBase.New()
        Me.db = db
        Me.log = log
    End Sub

    'Cancel_Grace_Period
    Public Sub cancelGracePeriod()

        Dim gracePeriodCollection = db.GetCollection(Of gracePeriod)("graceperiod")
        gracePeriodCollection.EnsureIndex(Function(x) x._guid)
        Dim result = gracePeriodCollection.FindAll()
        ' Nothing when the collection is empty, which sends control to the insert branch below.
        Dim results As gracePeriod = result(0)
        _isGracePeriodEnabled = False
        _gracePeriodExpired = False

        ' Detaching graceTimerElapsed before disposal stops the old timer calling back into this
        ' object.
        If gTimer IsNot Nothing Then
            gTimer.Stop()
            gTimer.Enabled = False
            RemoveHandler gTimer.Elapsed, AddressOf Me.graceTimerElapsed
            gTimer.Dispose()
        End If
        If (results IsNot Nothing) Then

            ' Start and end both become now and isGracePeriod False, so if the licence later
            ' disappears setInitialGracePeriod opens a fresh 30-day window instead of resuming an
            ' old one.
            results.datetimeStart = PasswordHash.Encode(CStr(DateTime.UtcNow))
            results.datetimeEnd = PasswordHash.Encode(CStr(DateTime.UtcNow))
            results.isExpired = PasswordHash.Encode("False")
            ' Reads the tlli property, so _tlli must already be assigned; the tlli setter does so
            ' before calling here.
            results.hardwareID = PasswordHash.Encode(tlli.HWID.ActualHardwareID(False))
            results.isGracePeriod = PasswordHash.Encode("False")
            gracePeriodCollection.Update(results)

        Else

            ' The new record takes its player count from getPlayerCount and its window from
            ' memory, which holds DateTime's default value if no window was set before.
            Dim newGrace As New gracePeriod With {
                    .datetimeEnd = PasswordHash.Encode(CStr(_gracePeriodEnd)),
                    .datetimeStart = PasswordHash.Encode(CStr(_gracePeriodStart)),
                    .hardwareID = PasswordHash.Encode(tlli.HWID.ActualHardwareID(False)),
                    .isExpired = PasswordHash.Encode("False"),
                    .isGracePeriod = PasswordHash.Encode("False"),
                    .playerCount = PasswordHash.Encode(getPlayerCount().ToString)
            }
            gracePeriodCollection.Insert(newGrace)

            log.[Error]("Unable to find database Entry, new Entry has been created")

        End If


    End Sub

    ''' <summary>
    ''' Persists the in-memory window and marks it as active; setInitialGracePeriod calls this right
    ''' after opening a fresh window.
    ''' </summary>
    Public Sub updateDatabaseTime()

        Dim gracePeriodCollection = db.GetCollection(Of gracePeriod)("graceperiod")
        gracePeriodCollection.EnsureIndex(Function(x) x._guid)
        Dim results As gracePeriod = gracePeriodCollection.FindAll()(0)

        If (results IsNot Nothing) Then

            results.datetimeStart = PasswordHash.Encode(CStr(_gracePeriodStart))
            results.datetimeEnd = PasswordHash.Encode(CStr(_gracePeriodEnd))
            results.isGracePeriod = PasswordHash.Encode("True")
            gracePeriodCollection.Update(results)
        Else

            Dim newGrace As New gracePeriod With {
                .datetimeEnd = PasswordHash.Encode(CStr(_gracePeriodEnd)),
                .datetimeStart = PasswordHash.Encode(CStr(_gracePeriodStart)),
                .isGracePeriod = PasswordHash.Encode("True"),
                .isExpired = PasswordHash.Encode("True")
            }
            gracePeriodCollection.Insert(newGrace)

            log.[Error]("Unable to find database Entry, new Entry has been created")

        End If

    End Sub
    ''' <summary>
    ''' Acts only while _isGracePeriodEnabled is True. No record gives a 30-day window kept only in
    ''' memory; a record with isGracePeriod False gets a new window from now that is written back;
    ''' otherwise the stored start and end are reused, so a restart resumes the same window.
    ''' </summary>
    Public Sub setInitialGracePeriod(gracePeriod As gracePeriod)
        log.Info("Attempting to Set Intial Grace Period - reading from Database first")
        If _isGracePeriodEnabled Then

            If gracePeriod Is Nothing Then
                _gracePeriodStart = System.DateTime.UtcNow
                _gracePeriodEnd = _gracePeriodStart.AddDays(30)
            Else
                If PasswordHash.Decode(gracePeriod.isGracePeriod) = "False" Then
                    _gracePeriodStart = System.DateTime.UtcNow
                    _gracePeriodEnd = _gracePeriodStart.AddDays(30)
                    updateDatabaseTime()
                Else
                    ' The stored text came from CStr, so Parse relies on the same current culture
                    ' to read it back.
                    _gracePeriodStart = DateTime.Parse(PasswordHash.Decode(gracePeriod.datetimeStart))
                    _gracePeriodEnd = DateTime.Parse(PasswordHash.Decode(gracePeriod.datetimeEnd))
                End If

                ' Any decoded text other than "False" counts as expired.
                If PasswordHash.Decode(gracePeriod.isExpired) = "False" Then
                    _gracePeriodExpired = False
                Else
                    _gracePeriodExpired = True
                End If

            End If
            RaiseEvent sendEmail("Grace Period", "Grace Period Enabled - Period Remaining - " & GetRemainingPeriod)

            log.Info("Grace Period Set Start - " & _gracePeriodStart.ToString)
            log.Info("Grace Period Set End - " & _gracePeriodEnd.ToString)
            ' Only a live window gets the daily timer; an expired one is just reported by email.
            If _gracePeriodExpired = False Then

                gTimer = New System.Timers.Timer()
                gTimer.Enabled = True
                ' 24 hours is 86,400,000 ms, so the first expiry check runs a full day after this
                ' call, not at once.
                gTimer.Interval = New TimeSpan(24, 0, 0).TotalMilliseconds
                AddHandler gTimer.Elapsed, AddressOf Me.graceTimerElapsed
                gTimer.Start()
            Else
                RaiseEvent sendEmail("Grace Period", "Grace Period Expired - Delay has been disabled")
            End If
        Else
            log.Info("Setting Grace Period Failed as this was set on - " & _gracePeriodStart.ToString)
        End If


    End Sub

    ''' <summary>
    ''' With a licence the first allowed feature is read as COUNT=n, e.g. "COUNT=5" loses its prefix
    ''' and CInt gives 5; with no features a demo licence counts 1 and any other 0.
    ''' </summary>
    Public Function getPlayerCount() As Integer

        If tlli.MyLicense IsNot Nothing Then
            If tlli.MyLicense.AllowedFeatures.Count > 0 Then
                Return CInt(tlli.MyLicense.AllowedFeatures.Item(0).Replace("COUNT=", ""))
            Else
                If tlli.MyLicense.IsDemo = True Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        Else
            ' Without a licence the count comes from the stored record; an empty collection or a
            ' non-numeric value raises an exception here and yields 0.
            Try
                Dim gracePeriodCollection = db.GetCollection(Of gracePeriod)("graceperiod")
                gracePeriodCollection.EnsureIndex(Function(x) x._guid)
                Return CInt(PasswordHash.Decode(gracePeriodCollection.FindAll()(0).playerCount))
            Catch ex As Exception
                Return 0
            End Try
        End If

    End Function

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. Past _gracePeriodEnd this marks
    ''' the window expired in memory and in the database and stops the timer; before that it emails
    ''' the full window length each day.
    ''' </summary>
    Public Sub graceTimerElapsed(ByVal sender As Object, ByVal e As System.EventArgs)
        If _isGracePeriodEnabled Then
            If DateTime.Compare(DateTime.UtcNow, _gracePeriodEnd) > 0 Then

                log.Info("Grace Period has Elapsed - Delay Functionality Disabled")
                _gracePeriodExpired = True
                gTimer.Stop()
                gTimer.Enabled = False
                updateGraceExpired()
                RaiseEvent sendEmail("Grace Period", "Grace Period Expired - Delay has been disabled")
            Else
                RaiseEvent sendEmail("Grace Period", "Grace Period Enabled - Period Remaining - " & _gracePeriodEnd.Subtract(_gracePeriodStart).TotalDays & " Days")

            End If

        End If
    End Sub

    Public Property GraceTimer() As Boolean

        Get

            Return _isGracePeriodEnabled
        End Get
        Set(ByVal value As Boolean)
            _isGracePeriodEnabled = True

        End Set

    End Property


    ''' <summary>
    ''' Assigning True raises DisableCheckTimer; assigning False does nothing.
    ''' </summary>
    Public Property DisableTimer() As Boolean
        Get
            Return _disabletimer
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                RaiseEvent DisableCheckTimer()
            End If

        End Set
    End Property

End Class
