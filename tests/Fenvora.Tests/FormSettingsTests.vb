Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms
Imports Fenvora
Imports Xunit

' EvtaNexFormSettings stores the layout in tbl_ams_formsettings of fenvora_test (run under xvfb-run).
Public Class FormSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' One connection per test instance, closed in Dispose and shared by every EvtaNexFormSettings
    ''' the test creates.
    ''' </summary>
    Private ReadOnly conn As SqlConnection = New EvtaNexDB(TestDb.Server, TestDb.Name).GetSqlConnection()

    Public Sub New()
        ' Both test users' rows are deleted before each test, so every test starts with no saved
        ' layout.
        TestDb.Exec("DELETE FROM tbl_ams_formsettings WHERE fld_ams_usrid IN (@p0, @p1)", 901, 902)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Close()
    End Sub

    ' A form with a panel holding a tree view, all named as the settings name them.
    Private Shared Function MakeForm(ByVal x As Integer, ByVal size As Integer, ByVal state As FormWindowState) As Form
        ' The manual start position stops Windows Forms from replacing the Location set below. The
        ' panel and tree view share the x argument, so restored bounds show which form was saved.
        Dim frm As New Form With {.Name = "frmLayout", .StartPosition = FormStartPosition.Manual}
        Dim pnl As New Panel With {.Name = "pnl", .Location = New Point(x, 5), .Size = New Size(size, size)}
        pnl.Controls.Add(New TreeView With {.Name = "tv", .Location = New Point(x, 7), .Size = New Size(size, 40)})
        frm.Controls.Add(pnl)
        frm.Location = New Point(x, 60)
        ' The form size comes from the single size argument: 150 gives 450 x 300, the size the
        ' restore test expects, and 100 gives 300 x 200.
        frm.Size = New Size(size * 3, size * 2)
        frm.WindowState = state
        Return frm
    End Function

    ''' <summary>
    ''' The form loaded into is built with other values (x 10, size 100, maximized), so any value
    ''' that changes shows the stored layout was applied.
    ''' </summary>
    Private Function Loaded(ByVal user As Integer) As Form
        Dim settings As New EvtaNexFormSettings(conn, user)
        settings.init()
        Dim frm As Form = MakeForm(10, 100, FormWindowState.Maximized)
        settings.load_formsettings(frm)
        Return frm
    End Function

    ''' <summary>
    ''' Saves a normal-state form at x 30 with size 150, calling init, then save_formposition, then
    ''' save, the order every test here uses.
    ''' </summary>
    Private Sub Save(ByVal user As Integer)
        Dim settings As New EvtaNexFormSettings(conn, user)
        settings.init()
        settings.save_formposition(MakeForm(30, 150, FormWindowState.Normal))
        settings.save()
    End Sub

    <Fact>
    Public Sub SavedLayoutIsRestoredForTheSameUser()
        Save(901)

        Dim frm As Form = Loaded(901)
        Assert.Equal(FormWindowState.Normal, frm.WindowState)
        ' MakeForm fixes the y values (60 for the form, 5 and 7 for the controls), so only x and
        ' the sizes show what was restored.
        Assert.Equal(New Point(30, 60), frm.Location)
        Assert.Equal(New Size(450, 300), frm.Size)
        Dim pnl As Control = frm.Controls("pnl")
        Assert.Equal(New Rectangle(30, 5, 150, 150), pnl.Bounds)
        Assert.Equal(New Rectangle(30, 7, 150, 40), pnl.Controls("tv").Bounds)
    End Sub

    <Fact>
    Public Sub OtherUserOrOtherVersionStartsEmpty()
        Save(901)
        ' User 902 has no row, so the form keeps the Maximized state MakeForm gave it.
        Assert.Equal(FormWindowState.Maximized, Loaded(902).WindowState)

        ' Once the stored version differs from the one the class expects, the row is ignored, and
        ' even user 901 gets an unchanged form.
        TestDb.Exec("UPDATE tbl_ams_formsettings SET fld_ams_ver = '0.9' WHERE fld_ams_usrid = @p0", 901)
        Assert.Equal(FormWindowState.Maximized, Loaded(901).WindowState)
    End Sub

    ' A fill-docked tree view takes its bounds from docking; the panel after it is restored.
    <Fact>
    Public Sub PanelAfterFillDockedTreeViewIsRestored()
        ' Uses another form name than frmLayout so these rows do not mix with the other tests'
        ' layout; x sets both the position and the size of pnl2.
        Dim make = Function(x As Integer)
                       Dim frm As New Form With {.Name = "frmLayoutFill"}
                       frm.Controls.Add(New TreeView With {.Name = "tvFill", .Dock = DockStyle.Fill})
                       frm.Controls.Add(New Panel With {.Name = "pnl2", .Location = New Point(x, 5), .Size = New Size(x, x)})
                       Return frm
                   End Function
        Dim settings As New EvtaNexFormSettings(conn, 901)
        settings.init()
        settings.save_formposition(make(40))
        settings.save()
        ' A new settings instance and a form built with x 10 ensure the 40 asserted below comes
        ' from the table.
        settings = New EvtaNexFormSettings(conn, 901)
        settings.init()
        Dim loaded As Form = make(10)
        settings.load_formsettings(loaded)
        ' pnl2 gets its saved bounds even though the fill-docked tree view before it has none of
        ' its own to restore.
        Assert.Equal(New Rectangle(40, 5, 40, 40), loaded.Controls("pnl2").Bounds)
    End Sub

End Class
