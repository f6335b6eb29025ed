Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection

''' <summary>
''' Drives a form as a person would: calls its handlers, pumps its messages, and closes every modal
''' box that opens meanwhile, keeping the texts it showed.
''' </summary>
Public Module FormDriver
    Public ReadOnly Dialogs As New List(Of String)
    Private WithEvents closer As Timer
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private Sub CloseModals(sender As Object, e As EventArgs) Handles closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
            Dim message = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dialogs.Add(f.Text & "|" & String.Join("|", AllTexts(f)) & "|" & If(message Is Nothing, "", CStr(message.GetValue(f))))
            f.DialogResult = DialogResult.Cancel
            f.Close()
        Next
    End Sub

    Private Iterator Function AllTexts(c As Control) As IEnumerable(Of String)
        For Each child As Control In c.Controls
            Yield child.Text
            For Each t In AllTexts(child)
                Yield t
            Next
        Next
    End Function

    Public Sub Start()
        Dialogs.Clear()
        If closer Is Nothing Then closer = New Timer With {.Interval = 100}
        closer.Start()
    End Sub

    Public Sub PumpUntil(done As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim [end] = DateTime.Now.AddSeconds(seconds)
        While Not done()
            If DateTime.Now > [end] Then Throw New TimeoutException("The form did not get there in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Sub Pump(Optional ms As Integer = 300)
        Dim [end] = DateTime.Now.AddMilliseconds(ms)
        PumpUntil(Function() DateTime.Now > [end])
    End Sub

    Public Function CallPrivate(target As Object, method As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(method, Any).Invoke(target, args)
    End Function

    ''' <summary>A private field, or the property that a WithEvents field stands behind.</summary>
    Public Function GetPrivate(Of T)(target As Object, name As String) As T
        Dim prop = target.GetType().GetProperty(name, Any)
        If prop IsNot Nothing Then Return CType(prop.GetValue(target), T)
        Return CType(target.GetType().GetField(name, Any).GetValue(target), T)
    End Function

    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "apt-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A fresh copy of the sample printers, used by the printer stand-in.</summary>
    Public Function NewPrinters() As String
        Dim dir = NewFolder()
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printers"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Environment.SetEnvironmentVariable("BLACKICE_PRINTERS", dir)
        Return dir
    End Function

    ''' <summary>Puts a recording xdg-open first on PATH; returns the file that receives what it was asked to open.</summary>
    Public Function RecordingOpener() As String
        Dim dir = NewFolder(), record = Path.Combine(dir, "opened.txt")
        File.WriteAllText(Path.Combine(dir, "xdg-open"), "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > '" & record & ".tmp' && mv '" & record & ".tmp' '" & record & "'" & vbLf)
        Process.Start(New ProcessStartInfo("chmod", "+x xdg-open") With {.WorkingDirectory = dir, .UseShellExecute = False}).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", dir & ":" & Environment.GetEnvironmentVariable("PATH"))
        Return record
    End Function

    ''' <summary>What the recording xdg-open was asked to open.</summary>
    Public Function Opened(record As String) As String
        PumpUntil(Function() File.Exists(record), 10)
        Return File.ReadAllText(record)
    End Function
End Module
