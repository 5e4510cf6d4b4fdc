' Each test opens a fresh program window, lets it settle, and then drives Functions through that
' window's controls. One test round-trips field values through the working device-memory image and
' its stored copy; the other checks the linear-scale warning label. STA is set because WinForms
' controls need a single-threaded apartment.
<Assembly: Apartment(Threading.ApartmentState.STA)>

''' <summary>
''' Functions' own rules, run against the program's window as it starts.
''' </summary>
Public Class FunctionsTests
    Private F As _022121_00_R10_00.Form1

    <SetUp>
    Public Sub Open()
        F = New _022121_00_R10_00.Form1()
        F.Show()
        ' Pumps pending messages so the shown window has finished loading before the test edits
        ' it.
        Application.DoEvents()
    End Sub

    <TearDown>
    Public Sub Close()
        F.Close()
        F.Dispose()
    End Sub

    <Test>
    Public Sub ImageRoundTripGivesBackTheFormAndTheImagesCompare()
        F.TextBox9.Text = "42.5"
        F.TB_Disp_Message.Text = "A  B"
        Functions.TransferFormToDevMemImgWorking()
        Functions.CopyWorkingToStored()
        Assert.IsTrue(Functions.IsWorkingSameAsStored())
        F.TextBox9.Text = "0"
        Functions.TransferDevMemImgWorkingToForm()
        Assert.AreEqual("42.5", F.TextBox9.Text)
        Assert.AreEqual("A  B", F.TB_Disp_Message.Text)
        ' Flipping the low bit of byte 74 makes working and stored differ.
        F.DevMemImgWorking(74) = F.DevMemImgWorking(74) Xor 1
        Assert.IsFalse(Functions.IsWorkingSameAsStored())
        Functions.CopyStoredToWorking()
        Assert.IsTrue(Functions.IsWorkingSameAsStored())
    End Sub

    <Test>
    Public Sub NonRisingLinearPointShowsTheWarning()
        Dim Page As Control = F.Label74
        Do While Page IsNot Nothing
            ' Selects every enclosing tab page, because a control on a hidden page never reports
            ' Visible as true.
            If TypeOf Page Is TabPage Then CType(Page.Parent, TabControl).SelectedTab = Page
            Page = Page.Parent
        Loop
        F.RB_Scale_Lin.Checked = True
        F.Track_Scale_NoDataPnts.Value = 3
        F.Lin_In_0.Text = "0"
        F.Lin_In_1.Text = "50"
        ' At 40 the third point falls below the second point's 50, so the warning should appear.
        F.Lin_In_2.Text = "40"
        Functions.ValidateAndShowLinear()
        Assert.IsTrue(F.Label74.Visible)
        F.Lin_In_2.Text = "100"
        Functions.ValidateAndShowLinear()
        Assert.IsFalse(F.Label74.Visible)
    End Sub
End Class
