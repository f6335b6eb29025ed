Imports System.Linq
Imports System.Threading
Imports Autoprint_Sample

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own set of paths. printers is the copied printer folder. root is a new
    ''' temp folder, and input, output and log all sit under it.
    ''' </summary>
    Private ReadOnly printers, root, input, output, log As String
    Private form As Form1

    ''' <summary>
    ''' Form1 reads and writes its settings in this file under the user's application-data folder.
    ''' The file is deleted before and after each test, so settings saved by one test never reach
    ''' the next start.
    ''' </summary>
    Private Shared ReadOnly Property AppIni As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Auto-print SDK", "Auto Print VB.NET Sample.ini")
        End Get
    End Property

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this is per-test setup. NewPrinters sets
    ''' BLACKICE_PRINTERS before any form exists. Only the input folder is created here.
    ''' FormDriver.Start clears Dialogs and starts the timer that closes modal boxes.
    ''' </summary>
    Public Sub New()
        printers = NewPrinters()
        File.Delete(AppIni)
        root = NewFolder()
        input = Path.Combine(root, "In")
        output = Path.Combine(root, "Out")
        log = Path.Combine(root, "log.txt")
        Directory.CreateDirectory(input)
        FormDriver.Start()
    End Sub

    ''' <summary>
    ''' Closing the form saves its settings, as the closing test shows. The settings file is
    ''' therefore deleted only after Close; deleting it first would leave the file that closing
    ''' writes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing AndAlso Not form.IsDisposed Then
            form.Close()
            form.Dispose()
        End If
        File.Delete(AppIni)
    End Sub

    ''' <summary>
    ''' Pumping after Show lets the form's load and startup messages run before a test reads its
    ''' controls.
    ''' </summary>
    Private Sub Open()
        form = New Form1()
        form.Show()
        Pump()
    End Sub

    ''' <summary>
    ''' Looks up the control by its private name, going through the property that stands behind a
    ''' WithEvents field.
    ''' </summary>
    Private Function Ctl(Of T)(name As String) As T
        Return GetPrivate(Of T)(form, name)
    End Function

    Private Function Box(name As String) As TextBox
        Return Ctl(Of TextBox)(name)
    End Function

    ''' <summary>
    ''' Fills all five path boxes, which is what enables Start. The Processed and Failed folders sit
    ''' under input. logFile replaces the default log path, for example to supply a .csv log.
    ''' </summary>
    Private Sub SetPaths(Optional logFile As String = Nothing)
        Box("input_Dir_TextBox").Text = input
        Box("output_Dir_TextBox").Text = output
        Box("proc_Dir_TextBox").Text = Path.Combine(input, "Processed")
        Box("failed_Dir_TextBox").Text = Path.Combine(input, "Failed")
        Box("log_File_TextBox").Text = If(logFile, log)
    End Sub

    ''' <summary>
    ''' Each file holds "content of &lt;name&gt;", so a test can check that an output file carries
    ''' its input's text.
    ''' </summary>
    Private Sub Drop(ParamArray names As String())
        For Each n In names
            File.WriteAllText(Path.Combine(input, n), "content of " & n)
        Next
    End Sub

    ''' <summary>
    ''' Calling the handler by reflection skips the button entirely, so the handler runs even when
    ''' the button is disabled.
    ''' </summary>
    Private Sub Click(handler As String)
        CallPrivate(form, handler, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads workerThread. It is Nothing until Start has launched a run, which the refusal test
    ''' relies on.
    ''' </summary>
    Private Function Worker() As Thread
        Return GetPrivate(Of Thread)(form, "workerThread")
    End Function

    ''' <summary>
    ''' Waits until the worker has ended, or until no worker was created. The extra Pump then
    ''' handles updates still queued for the form before the asserts run.
    ''' </summary>
    Private Sub RunToEnd()
        Click("start_Button_Click")
        PumpUntil(Function() Worker() Is Nothing OrElse Not Worker().IsAlive)
        Pump()
    End Sub

    <Fact>
    Public Sub StartUpListsTheSupportedVirtualPrintersTheirOutputFolderAndProfiles()
        Open()
        Dim printersBox = Ctl(Of ComboBox)("printer_ComboBox")
        Dim listed = printersBox.Items.Cast(Of String)().ToArray()
        Assert.Contains("BlackIce_TIFF", listed)
        Assert.Contains("BlackIce_PDF", listed)
        Assert.DoesNotContain("Office_Printer", listed)
        Assert.Equal("BlackIce_TIFF", printersBox.Text)
        ' At startup the box shows the <<HOME>> text unexpanded. Printing Preferences replaces it
        ' with the expanded HOME path.
        Assert.Equal("<<HOME>>\BlackIceOutput", Box("output_Dir_TextBox").Text)
        Assert.Equal({"Use current printer settings", "Merged PDF"}, Ctl(Of ComboBox)("profile_ComboBox").Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub StartAndViewLogUnlockOnlyWhenAllFivePathsHoldText()
        Open()
        SetPaths()
        Assert.True(Ctl(Of Button)("start_Button").Enabled)
        Assert.True(Ctl(Of Button)("viewLog_Button").Enabled)
        ' Clearing any one of the five boxes disables both buttons again.
        Box("log_File_TextBox").Text = ""
        Assert.False(Ctl(Of Button)("start_Button").Enabled)
        Assert.False(Ctl(Of Button)("viewLog_Button").Enabled)
    End Sub

    <Fact>
    Public Sub StartConvertsEachFileMovesItCountsAndLogs()
        ' The files are written before Open, so they are already present when the run starts.
        ' Every input type comes out as .tif.
        Drop("one.doc", "two.txt", "three.pdf")
        Open()
        SetPaths()
        RunToEnd()

        For Each name In {"one", "two", "three"}
            Assert.True(File.Exists(Path.Combine(output, name & ".tif")), name)
        Next
        Assert.Equal("content of two.txt", File.ReadAllText(Path.Combine(output, "two.tif")))
        Assert.Equal(3, Directory.GetFiles(Path.Combine(input, "Processed")).Length)
        ' The input folder ends up empty because each file was moved into Processed.
        Assert.Empty(Directory.GetFiles(input))
        Assert.Equal("3", form.converted_Count_Label.Text)
        Assert.Equal("0", form.failed_Converted_Count_Label.Text)
        Dim logged = File.ReadAllText(log)
        ' The log is split on LF and the success lines are counted: one per file, three in all.
        Assert.Equal(3, logged.Split(ChrW(10)).Count(Function(l) l.Contains("Printing was successful. Output file: ")))
        Assert.Contains("Finished printing", form.result_RichTextBox.Text)
        Assert.True(Ctl(Of Button)("start_Button").Enabled)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub AFileRemovedBeforeTheWorkerReachesItIsLoggedAndTheRunGoesOn()
        Drop("a.doc", "b.doc")
        Open()
        SetPaths()
        ' While the worker logs the start of the first file, the other one is taken away.
        Dim removed As String = Nothing
        ' This handler runs on the form's thread each time the result box changes. The first time
        ' a start line appears, it deletes the input file not yet named there. Setting removed
        ' makes it act only once. With a.doc and b.doc, if a.doc's start is shown, b.doc is
        ' deleted, that file's error line is expected, and the count ends at 1.
        AddHandler form.result_RichTextBox.TextChanged,
            Sub()
                Dim shown = form.result_RichTextBox.Text
                If removed Is Nothing AndAlso shown.Contains("Printing was started, ") Then
                    removed = Directory.GetFiles(input).First(Function(f) Not shown.Contains(f))
                    File.Delete(removed)
                End If
            End Sub
        RunToEnd()

        Assert.Contains("Error printing: " & removed & " not found.", form.result_RichTextBox.Text)
        Assert.Contains("Finished printing", form.result_RichTextBox.Text)
        Assert.Equal("1", form.converted_Count_Label.Text)
        Assert.True(Ctl(Of Button)("start_Button").Enabled)
    End Sub

    <Fact>
    Public Sub StopEndsTheRunAfterTheFileInHand()
        Drop("a.doc", "b.doc", "c.doc")
        Open()
        SetPaths()
        ' Stop is clicked right after Start. The worker finishes the file it holds and stops: one
        ' file goes to Processed and two stay in input.
        Click("start_Button_Click")
        Click("stop_Button_Click")
        PumpUntil(Function() Not Worker().IsAlive)
        Pump()

        Assert.Single(Directory.GetFiles(Path.Combine(input, "Processed")))
        Assert.Equal(2, Directory.GetFiles(input).Length)
        Assert.Equal("1", form.converted_Count_Label.Text)
        Assert.Contains("Printing stopping...", form.result_RichTextBox.Text)
    End Sub

    <Fact>
    Public Sub ProfileIsAppliedAroundEachFileAndThePrinterSettingsRestored()
        Drop("a.doc", "b.doc")
        Open()
        ' Index 1 is "Merged PDF", the second profile listed at startup.
        Ctl(Of ComboBox)("profile_ComboBox").SelectedIndex = 1
        SetPaths()
        RunToEnd()

        ' The profile merges every document into one multipage file named by the profile.
        Assert.Equal(("content of a.doc" & "content of b.doc").Length, New FileInfo(Path.Combine(output, "Merged.pdf")).Length)
        Assert.Equal(2, Directory.GetFiles(Path.Combine(input, "Processed")).Length)
        Dim printer = File.ReadAllText(Path.Combine(printers, "BlackIce_TIFF.ini"))
        ' Only the text before the first "[Profile" section is checked. That part must show the
        ' tif extension again, and no TempProfile may remain anywhere in the file.
        Assert.Contains("FileExtension=tif", printer.Split({"[Profile"}, StringSplitOptions.None)(0))
        Assert.DoesNotContain("TempProfile", printer)
    End Sub

    <Fact>
    Public Sub PrintingPreferencesOutputFolderFollowsOnlyThePrintersOwn()
        Open()
        ' With the output box at its startup value, Printing Preferences fills in the printer's
        ' own folder. Once the user has typed another folder, it leaves the box alone.
        Click("printingPreferences_Button_Click")
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") & "\BlackIceOutput", Box("output_Dir_TextBox").Text)

        Box("output_Dir_TextBox").Text = output
        Click("printingPreferences_Button_Click")
        Assert.Equal(output, Box("output_Dir_TextBox").Text)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub ViewLogWarnsWhenTheLogFileIsMissing()
        Open()
        SetPaths()
        Click("viewLog_Button_Click")
        ' The extra Pump gives the 100 ms closing timer time to record and close the message box.
        Pump()
        Assert.Contains(Dialogs, Function(d) d.Contains("The log file could not be found!"))
    End Sub

    <Fact>
    Public Sub ViewLogHandsTheLogFileToTheSystemsOpener()
        ' The opener is placed on PATH before the form opens, so the handler's call reaches the
        ' recording script.
        Dim record = RecordingOpener()
        File.WriteAllText(log, "logged")
        Open()
        SetPaths()
        Click("viewLog_Button_Click")
        Assert.Equal(log, Opened(record))
        Assert.True(form.Visible)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub HelpHandsTheHelpPageToTheSystemsOpener()
        Dim record = RecordingOpener()
        Open()
        Click("help_pictureBox_Click")
        Assert.Equal("http://help.example/Help/Tools/Auto-print%20SDK/webhelp/Auto-print_VB_NET_Sample.htm", Opened(record))
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub AboutShowsVersionAndCopyrightYear()
        Open()
        Click("menuItem4_Click")
        ' The recorded text includes every label in the box, so the version and year can be found
        ' in it.
        Dim about = Assert.Single(Dialogs)
        Assert.Contains(Form1.VERSION_STR, about)
        Assert.Contains(Form1.COPYYEAR, about)
    End Sub

    <Fact>
    Public Sub ClosingSavesTheSettingsAndTheNextStartRestoresThem()
        Open()
        ' The printer choice and the paths are saved on Close and restored by the next Open. Start
        ' is enabled again because all five paths are filled.
        Ctl(Of ComboBox)("printer_ComboBox").SelectedItem = "BlackIce_PDF"
        SetPaths()
        form.Close()
        Assert.True(File.Exists(AppIni))

        Open()
        Assert.Equal("BlackIce_PDF", Ctl(Of ComboBox)("printer_ComboBox").Text)
        Assert.Equal(input, Box("input_Dir_TextBox").Text)
        Assert.Equal(output, Box("output_Dir_TextBox").Text)
        Assert.Equal(log, Box("log_File_TextBox").Text)
        Assert.True(Ctl(Of Button)("start_Button").Enabled)
    End Sub

    <Fact>
    Public Sub MovingNeverOverwritesButNumbersTheName()
        Dim dest = Path.Combine(root, "dest")
        Directory.CreateDirectory(dest)
        File.WriteAllText(Path.Combine(dest, "report.doc"), "old")
        File.WriteAllText(Path.Combine(dest, "report(1).doc"), "older")
        Drop("report.doc")

        ' dest already holds report.doc and report(1).doc, so the moved file becomes report(2).doc
        ' and both existing files stay unchanged.
        Call New BiThreads(Nothing).MoveTo(Path.Combine(input, "report.doc"), dest)

        Assert.Equal("content of report.doc", File.ReadAllText(Path.Combine(dest, "report(2).doc")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(dest, "report.doc")))
    End Sub

    <Fact>
    Public Sub AFailedPrintGoesToFailedAndIsCounted()
        Drop("bad.doc", "good.doc")
        ' A directory named bad.tif blocks bad.doc's output, so that file fails while good.doc
        ' still succeeds. This line also creates the output folder.
        Directory.CreateDirectory(Path.Combine(output, "bad.tif"))
        Open()
        SetPaths()
        RunToEnd()

        Assert.True(File.Exists(Path.Combine(input, "Failed", "bad.doc")))
        Assert.True(File.Exists(Path.Combine(input, "Processed", "good.doc")))
        Assert.Equal("1", form.converted_Count_Label.Text)
        Assert.Equal("1", form.failed_Converted_Count_Label.Text)
        Assert.Contains("Error printing: ", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub StartIsRefusedForALogThatIsNotTxtAndForAMissingInputFolder()
        Drop("a.doc")
        Open()
        ' A .csv log path is refused before any worker thread is created.
        SetPaths(Path.Combine(root, "log.csv"))
        Click("start_Button_Click")
        Assert.Contains("The specified log file extension is incorrect", form.result_RichTextBox.Text)
        Assert.Null(Worker())

        SetPaths()
        ' A missing input folder is refused too, and a.doc is left in place.
        Box("input_Dir_TextBox").Text = Path.Combine(root, "Missing")
        Click("start_Button_Click")
        Assert.Contains("is not exists.", form.result_RichTextBox.Text)
        Assert.Null(Worker())
        Assert.True(File.Exists(Path.Combine(input, "a.doc")))
    End Sub
End Class
