Imports System.Reflection
Imports Xunit

''' <summary>
''' The connection and the watchdog, run inside the test: they share the tools' connection, so they
''' run one after the other.
''' </summary>
Public Class InProcessTests

    <Fact>
    Public Sub ConnectionFailureIsReportedWithTheClientsError()
        ' A company database path that does not exist makes Connect return False. The test then
        ' checks that LastErrorNum and LastErrorString hold the client's own error rather than a
        ' generic one.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "/nonexistent/SBO_NONE.db")
        Assert.False(IXVINOR_SBOClass.SBOTools.Connect("0030002C", False, False))
        Assert.Equal(-7201, IXVINOR_SBOClass.SBOTools.LastErrorNum)
        Assert.Contains("Could not find SAP Business One", IXVINOR_SBOClass.SBOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub WatchdogShowsTheConnectedCompany()
        Dim co As New Company
        ' The variable must name this company's database file before Connect is called, so the
        ' connection opens the SBO_TEST company.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", co.DbFile)
        Assert.True(IXVINOR_SBOClass.SBOTools.Connect("0030002C", False, False))
        ' The add-on's module is reached by reflection, and its SBOapp is set to the tools'
        ' application, so the form's tick uses the connection the test just opened.
        Dim addOn As Type = GetType(B1_EDI_AddOn.frmStart).Assembly.GetType("B1_EDI_AddOn.modB1EDI_Addon")
        addOn.GetProperty("SBOapp").SetValue(Nothing, IXVINOR_SBOClass.SBOTools.SBOapp)
        Dim start As New B1_EDI_AddOn.frmStart
        ' The non-public timer handler is invoked once, directly, so the test does not wait for
        ' the timer. The status box is then read through its non-public property.
        GetType(B1_EDI_AddOn.frmStart).GetMethod("TimerWatchDog_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(start, {start, EventArgs.Empty})
        Dim status As Windows.Forms.TextBox = GetType(B1_EDI_AddOn.frmStart).GetProperty("tStatut", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(start)
        Assert.Equal("Connecté à SBO_TEST", status.Text)
    End Sub

End Class
