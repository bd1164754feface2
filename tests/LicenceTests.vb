Imports TreeksLicensingLibraryCore

Public Class LicenceTests
    ''' <summary>
    ''' In-memory LiteDB database. xUnit builds a new instance of the class for each test, so
    ''' records stored by one test never reach another.
    ''' </summary>
    Private ReadOnly db As New LiteDB.LiteDatabase(New MemoryStream())
    Private ReadOnly licence As New Licence(log4net.LogManager.GetLogger("LicenceTests"), db)
    Private ReadOnly notices As New List(Of String)

    Public Sub New()
        ' Only the body of each notice is kept, because the tests match notice text, not subjects.
        AddHandler licence.sendEmail, Sub(subject, body) notices.Add(body)
    End Sub

    ''' <summary>
    ''' Seeds the one grace record before tlli is assigned. Each field goes through
    ''' PasswordHash.Encode, and the assertions decode what Licence wrote back.
    ''' </summary>
    Private Sub Store(inGrace As String, start As DateTime, [end] As DateTime, Optional players As String = "0")
        db.GetCollection(Of gracePeriod)("graceperiod").Insert(New gracePeriod With {
            .isGracePeriod = PasswordHash.Encode(inGrace), .isExpired = PasswordHash.Encode("False"),
            .datetimeStart = PasswordHash.Encode(CStr(start)), .datetimeEnd = PasswordHash.Encode(CStr([end])),
            .playerCount = PasswordHash.Encode(players)})
    End Sub

    Private Function Stored() As gracePeriod
        ' Single fails the test if Licence added a second record instead of updating the seeded
        ' one.
        Return db.GetCollection(Of gracePeriod)("graceperiod").FindAll().Single()
    End Function

    <Fact>
    Public Sub NoLicenceStartsTheGracePeriod()
        ' The assertions follow straight after assigning tlli, so that assignment must run the
        ' grace check.
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        Assert.True(licence.isGracePeriodEnabled)
        Assert.Equal("30 Days", licence.GetRemainingPeriod)
        Assert.Contains(notices, Function(n) n.StartsWith("Grace Period Enabled"))
        Assert.Equal(0, licence.getPlayerCount())
        Assert.Equal(TLLInterface.Refusal, licence.tlli.ActivateSerial("ABC", "", "", ""))
    End Sub

    <Fact>
    Public Sub RecordInGraceKeepsItsDatesAcrossARestart()
        Store("True", DateTime.UtcNow.AddDays(-5), DateTime.UtcNow.AddDays(5), "4")
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        ' The expected 10 Days equals stored end minus stored start (+5 minus -5). It is neither
        ' the 5 days left until the end nor a fresh 30.
        Assert.Equal("10 Days", licence.GetRemainingPeriod)
        Assert.Equal(4, licence.getPlayerCount())
    End Sub

    <Fact>
    Public Sub RecordNotInGraceStartsANewWindowWrittenBack()
        Store("False", DateTime.UtcNow.AddDays(-50), DateTime.UtcNow.AddDays(-40))
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        Assert.Equal("30 Days", licence.GetRemainingPeriod)
        Assert.Equal("True", PasswordHash.Decode(Stored().isGracePeriod))
        ' Comparing against 29 days rather than 30 leaves room for time passing during the test.
        Assert.True(DateTime.Parse(PasswordHash.Decode(Stored().datetimeEnd)) > DateTime.UtcNow.AddDays(29))
    End Sub

    <Fact>
    Public Sub DailyCheckPastTheEndExpiresTheRecordAndSendsTheNotice()
        Store("True", DateTime.UtcNow.AddDays(-31), DateTime.UtcNow.AddDays(-1))
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        ' Loading a record whose end has passed does not yet expire it; the timer handler below
        ' does.
        Assert.False(licence.isGracePeriodExpired)
        licence.graceTimerElapsed(Nothing, EventArgs.Empty)
        Assert.True(licence.isGracePeriodExpired)
        Assert.Equal("True", PasswordHash.Decode(Stored().isExpired))
        Assert.Equal("Grace Period Expired - Delay has been disabled", notices.Last())
    End Sub
End Class
