<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs that need no module.</summary>
Public Class WizardTests

    ''' <summary>
    ''' Every test opens its own Wizard in a Using block. Disposing it sets Answer back to OK before
    ''' closing the form, so any message box that appears while the form closes is answered OK.
    ''' </summary>
    <Fact>
    Public Sub Start_OpensOnWelcomePageNotConnected()
        Using w As New Wizard()
            Dim v As Version = GetType(Procedura_guidata).Assembly.GetName().Version
            Assert.Same(w.Form.TabPage35, w.Page)
            ' The label joins Minor and Build with no dot between them, so assembly version 1.2.3
            ' is shown as "VER 1.23".
            Assert.Equal(String.Format("VER {0}.{1}{2}", v.Major, v.Minor, v.Build), w.Form.Label_versione.Text)
            Assert.Equal("Not connected", w.Form.txtStato.Text)
        End Using
    End Sub

    <Fact>
    Public Sub NextBackAndHome_MoveBetweenPages()
        Using w As New Wizard()
            w.Click(w.Form.btnAvanti)
            ' Next from the welcome page (TabPage35) leads to TabPage30, which is also where
            ' GoOffline clicks Work offline.
            Assert.Same(w.Form.TabPage30, w.Page)
            w.Click(w.Form.btnIndietro)
            Assert.Same(w.Form.TabPage35, w.Page)
            w.GoOffline()
            w.Click(w.Form.btnModCfg)
            Assert.Same(w.Form.TabPage28, w.Page)
            ' Home from the configuration page goes back to TabPage30, not to the welcome page.
            w.Click(w.Form.ButtonHome)
            Assert.Same(w.Form.TabPage30, w.Page)
        End Using
    End Sub

    <Fact>
    Public Sub WorkOffline_ShowsMenuWithoutModuleJobs()
        Using w As New Wizard()
            w.GoOffline()
            Assert.Same(w.Form.TabPage27, w.Page)
            ' Offline, the menu page still shows these two buttons, but they are disabled.
            Assert.False(w.Form.btnTestCfg.Enabled)
            Assert.False(w.Form.btnLoadStrum.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub NewConfiguration_WalksTheDefaultThroughEveryPage()
        Using w As New Wizard()
            w.GoOffline()
            w.Click(w.Form.btnNuovaCfg)
            Assert.Same(w.Form.TabPage2, w.Page)
            Assert.Equal(0, w.Form.cmbOut1Tipo.SelectedIndex)
            ' The defaults checked here differ from what EnterConfiguration sets, so the save test
            ' can tell a loaded value from a default.
            Assert.Equal(1, w.Form.cmbOut1enable.SelectedIndex)
            Assert.Equal(10D, w.Form.numOut1fondoScala.Value)
            Assert.Equal("V", w.Form.lblOut1fondoScala.Text)
            w.Click(w.Form.btnAvanti)
            Assert.Same(w.Form.TabPage3, w.Page)
            Assert.Equal(10D, w.Form.numOut2fondoScala.Value)
            w.Click(w.Form.btnAvanti)
            Assert.Same(w.Form.TabPage4, w.Page)
            Assert.Equal(10D, w.Form.numOut3fondoScala.Value)
            ' 20 mA is above the voltage range: back to voltage it is held at 10.5 V.
            w.Form.cmbOut3tipo.SelectedIndex = 1
            w.Form.numOut3fondoScala.Value = 20
            w.Form.cmbOut3tipo.SelectedIndex = 0
            ' The expected value is 10.5, not the default 10. Switching the type clamps the value
            ' to the top of the voltage range instead of resetting it.
            Assert.Equal(10.5D, w.Form.numOut3fondoScala.Value)
            w.Click(w.Form.btnAvanti)
            Assert.Same(w.Form.TabPage7, w.Page)
            Assert.Equal(0, w.Form.cmbMBon.SelectedIndex)
            Assert.Equal(4, w.Form.ComboBoxNewBaud.SelectedIndex)
            w.Click(w.Form.btnAvanti)
            Assert.Same(w.Form.TabPage26, w.Page)
            Assert.True(w.Form.LabelBaud.Visible)
            ' An empty Messages list shows that no message box appeared while walking through the
            ' pages.
            Assert.Empty(w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SaveThenOpenFile_GivesBackEveryValue()
        ' A GUID name in the temp folder keeps runs from sharing a file, and the Finally block
        ' deletes it even when an assertion fails.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".zc3ao")
        Try
            Using w As New Wizard()
                w.GoOffline()
                w.Click(w.Form.btnNuovaCfg)
                w.EnterConfiguration()
                ' FileName must be set before the click, because the timer fills in the file
                ' dialog as soon as it appears.
                w.FileName = file
                w.Click(w.Form.btnSaveCfgFile)
                ' Saving can finish after Click returns, so the test waits up to the default 20
                ' seconds for a file that is not empty.
                w.WaitFor(Function() IO.File.Exists(file) AndAlso New IO.FileInfo(file).Length > 0)
            End Using

            ' A second Wizard builds a new form, so any value that matches must have come from the
            ' file.
            Using w As New Wizard()
                w.GoOffline()
                w.Click(w.Form.btnModCfg)
                w.FileName = file
                w.Click(w.Form.btnLoadFile)
                ' CheckConfiguration starts from TabPage29, the page for a loaded configuration,
                ' so the test waits for it.
                w.WaitFor(Function() w.Page Is w.Form.TabPage29)
                w.CheckConfiguration()
                ' CheckConfiguration does not check cmbMBon, so it is checked here.
                Assert.Equal(1, w.Form.cmbMBon.SelectedIndex)
                Assert.Empty(w.Messages)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub Language_IsSavedAndUsedAtTheNextStart()
        ' Starting the form in Italian changes the thread cultures. Both are saved here and
        ' restored in Finally, so the tests that run after this one see the original cultures.
        Dim ui As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Using w As New Wizard()
                w.Language = 1
                w.Click(w.Form.LinguaToolStripMenuItem1)
                ' Choosing index 1 in the language dialog stores "it" in the ini file. The form
                ' keeps its language until the next start.
                Assert.Equal("it", clsINI.INI_LEGGI(w.Form.inifile, "GENERAL", "LANGUAGE", ""))
                Assert.Equal({"The language chosen is used from the next start of the program."}, w.Messages)
            End Using
            Using w As New Wizard()
                ' The second start reads the ini file, so the culture is it-IT with a decimal
                ' comma, and the labels are in Italian.
                Assert.Equal("it-IT", Threading.Thread.CurrentThread.CurrentCulture.Name)
                Assert.Equal(",", Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                Assert.Equal("Benvenuto in Easy ZC-3AO", w.Form.Label123.Text)
                w.Language = 0
                w.Click(w.Form.LinguaToolStripMenuItem1)
                ' The confirmation comes in Italian because this form started in Italian.
                Assert.Equal({"La lingua scelta sarà usata dal prossimo avvio del programma."}, w.Messages)
            End Using
            ' The third start shows English again, which also leaves the ini file set back to
            ' index 0's language.
            Using w As New Wizard()
                Assert.Equal("Welcome to Easy ZC-3AO", w.Form.Label123.Text)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = ui
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CheckForUpdate_OffersANewerVersionOnly()
        Dim xml As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Using w As New Wizard()
            Try
                ' UPDATE points the check at a local XML file, so no network is needed.
                clsINI.INI_SCRIVI(w.Form.inifile, "GENERAL", "UPDATE", xml)
                clsINI.INI_SCRIVI(w.Form.inifile, "GENERAL", "UPDATE-NAME", "update")
                ' v999 is newer than any build and v000 is older, so the two checks give the two
                ' different answers.
                IO.File.WriteAllText(xml, "<update><version>v999</version><url>http://localhost/</url></update>")
                ' Cancel declines the offer to open the download page.
                w.Answer = DialogResult.Cancel
                w.Click(w.Form.ControllaAggiornamentoToolStripMenuItem1)
                IO.File.WriteAllText(xml, "<update><version>v000</version><url>http://localhost/</url></update>")
                w.Click(w.Form.ControllaAggiornamentoToolStripMenuItem1)
                Assert.Equal({"A new version of the program is available. Open the download page?", "The program is up to date."}, w.Messages)
            Finally
                ' This runs before the Using block disposes the Wizard, so the form's ini file is
                ' reset while the form still exists.
                clsINI.INI_SCRIVI(w.Form.inifile, "GENERAL", "UPDATE", "")
                IO.File.Delete(xml)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Help_OpensWithoutLeavingThePage()
        Using w As New Wizard()
            w.Click(w.Form.btnAvanti)
            w.Click(w.Form.btnHelp)
            w.Click(w.Form.HelpToolStripMenuItem1)
            Assert.Same(w.Form.TabPage30, w.Page)
            Assert.Empty(w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Exit_AsksFirstAndClosesOnlyOnOk()
        Using w As New Wizard()
            w.Answer = DialogResult.Cancel
            w.Click(w.Form.ExitToolStripMenuItem)
            Assert.Equal({"Do you want to leave the program?"}, w.Messages)
            Assert.True(w.Form.Visible)
            w.Answer = DialogResult.OK
            w.Click(w.Form.ExitToolStripMenuItem)
            ' Either condition is accepted, because a closed form may or may not have been
            ' disposed yet.
            Assert.True(w.Form.IsDisposed OrElse Not w.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EasySetupInit_LeavesOnlyTheFileMenu()
        Using w As New Wizard()
            w.Form.EasySetupInit()
            ' The whole item sequence is compared, so the File menu must be the only item left.
            Assert.Equal({w.Form.FileToolStripMenuItem1}, w.Form.MenuStrip1.Items.Cast(Of ToolStripItem)())
        End Using
    End Sub

End Class
