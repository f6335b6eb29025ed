' Walks the files of an input folder, prints each one through the BiAutoPrint SDK to the printer
' in thPrinter, and then moves each input file into a processed folder or a failed folder while it
' counts successes and failures. Before each print, the run reads the printer's settings through
' BlackIceDEVMODE to pick the output type and the output path. The caller sets the folder and
' printer properties, and then runThread does the whole job; the host Form1 handles logging,
' folder creation, profile switching and status display. Several things end the run early: a
' settings reader that fails, a move into a folder that can't be reached, a stop request, or SDK
' error 57. Each of these clears thRunning and uninitializes the SDK.
Imports System.Threading
Imports BIAUTOPRINTLib
Imports System.IO


Class BiThreads
    Public frame As Form1 = Nothing

    Public Sub New(callingform As Form)
        ' TryCast gives Nothing instead of throwing when the form passed in is not a Form1, and
        ' every log and status call below goes through frame.
        frame = TryCast(callingform, Form1)
    End Sub

    ''' <summary>
    ''' Folder whose top-level files are listed by Directory.GetFiles at the start of runThread.
    ''' </summary>
    Public Property thInput() As String
        Get
            Return m_thInput
        End Get
        Set(value As String)
            m_thInput = value
        End Set
    End Property
    Private m_thInput As String
    ''' <summary>
    ''' Folder prefix used to build output file names; a backslash is added between it and the name,
    ''' so it should have no trailing separator.
    ''' </summary>
    Public Property thOutput() As String
        Get
            Return m_thOutput
        End Get
        Set(value As String)
            m_thOutput = value
        End Set
    End Property
    Private m_thOutput As String
    ''' <summary>
    ''' Folder that receives inputs whose print call failed; it is created through the form when
    ''' missing.
    ''' </summary>
    Public Property thFailed() As String
        Get
            Return m_thFailed
        End Get
        Set(value As String)
            m_thFailed = value
        End Set
    End Property
    Private m_thFailed As String
    ''' <summary>
    ''' Folder that receives inputs that printed; it is created through the form when missing.
    ''' </summary>
    Public Property thProc() As String
        Get
            Return m_thProc
        End Get
        Set(value As String)
            m_thProc = value
        End Set
    End Property
    Private m_thProc As String
    ''' <summary>
    ''' Full path of a file to skip during the scan; it is compared by exact string match against
    ''' the paths GetFiles returns.
    ''' </summary>
    Public Property thLog() As String
        Get
            Return m_thLog
        End Get
        Set(value As String)
            m_thLog = value
        End Set
    End Property
    Private m_thLog As String
    ''' <summary>
    ''' Printer name passed both to BIAPStartPrintingEx and to every BlackIceDEVMODE load.
    ''' </summary>
    Public Property thPrinter() As String
        Get
            Return m_thPrinter
        End Get
        Set(value As String)
            m_thPrinter = value
        End Set
    End Property
    Private m_thPrinter As String
    ''' <summary>
    ''' Reset to zero at the start of each run; it also counts failed files that were left in place
    ''' because they stayed locked.
    ''' </summary>
    Public Property thFailedCount() As Integer
        Get
            Return m_thFailedCount
        End Get
        Set(value As Integer)
            m_thFailedCount = value
        End Set
    End Property
    Private m_thFailedCount As Integer
    ''' <summary>
    ''' Reset to zero at the start of each run; it also counts printed files that could not be moved
    ''' because they stayed locked.
    ''' </summary>
    Public Property thConvCount() As Integer
        Get
            Return m_thConvCount
        End Get
        Set(value As Integer)
            m_thConvCount = value
        End Set
    End Property
    Private m_thConvCount As Integer
    ''' <summary>
    ''' Set to True only after the SDK is initialized; every path that ends the run, including the
    ''' settings readers below, sets it to False, and runThread checks it after reading settings.
    ''' </summary>
    Public Property thRunning() As Boolean
        Get
            Return m_thRunning
        End Get
        Set(value As Boolean)
            m_thRunning = value
        End Set
    End Property
    Private m_thRunning As Boolean
    ''' <summary>
    ''' Checked only after a file is fully handled, so a stop request takes effect between files and
    ''' never in the middle of a print.
    ''' </summary>
    Public Property thStop() As Boolean
        Get
            Return m_stop
        End Get
        Set(value As Boolean)
            m_stop = value
        End Set
    End Property
    Private m_stop As Boolean

    ''' <summary>
    ''' Both COM objects are created anew on each call to runThread.
    ''' </summary>
    Public BiAutoPrintThread As BiAutoPrint
    Public BiDevmode As BLACKICEDEVMODELib.BlackIceDEVMODE
    Public defaultOutPutFolder As String = String.Empty

    Public Sub runThread()
        ' Creating either COM object fails when its control is not registered; the run then
        ' returns before thRunning is set and without a status update.
        Try
            BiAutoPrintThread = New BiAutoPrint()
        Catch ex As Exception
            frame.createLogFile("The BiAutoPrint SDK ActiveX Control 32-bit is not registered on computer.")
            Return
        End Try

        Try
            BiDevmode = New BLACKICEDEVMODELib.BlackIceDEVMODE()
        Catch ex As Exception
            frame.createLogFile("The BlackIceDEVMODE ActiveX Control 32-bit is not registered on computer.")
            Return
        End Try

        ' Every exit path after this point, normal or early, calls BIAPUnInitialize to pair with
        ' this call.
        BiAutoPrintThread.BIAPInitialize()
        thRunning = True
        thConvCount = 0
        thFailedCount = 0
        Dim printing_result As Boolean = False
        ' Never reset inside the loop, but once it is set the run ends after the current file.
        Dim open_output_file As Boolean = False

        ' Process the list of files found in the directory. 
        Dim fileEntries As String() = Directory.GetFiles(thInput)
        Dim target_out_file As String = String.Empty


        For Each fileName As String In fileEntries

            ' File.Exists runs first and AndAlso short-circuits, so GetAttributes is never called
            ' on a file that vanished after the listing, where it would throw.
            Dim isHidden As Boolean = File.Exists(fileName) AndAlso (File.GetAttributes(fileName) And FileAttributes.Hidden) = FileAttributes.Hidden
            Dim isSystem As Boolean = File.Exists(fileName) AndAlso (File.GetAttributes(fileName) And FileAttributes.System) = FileAttributes.System

            If fileName <> thLog AndAlso Not isHidden AndAlso Not isSystem Then
                If File.Exists(fileName) Then
                    frame.createLogFile("Printing was started, " & fileName)
                    ' Called with False before each print and with True on each path that finishes
                    ' the file.
                    frame.applyProfileName(False)
                    ' Every branch below overwrites these defaults.
                    Dim output_file_type As Short = 6
                    Dim output_file_name As String = thOutput & "\" & Path.GetFileNameWithoutExtension(fileName)
                    Dim settings_file_gen = Me.GetFileGenMethod()
                    Dim is_merge_profile = Me.IsMergeProfile()
                    ' Output path choice. For example, with generation method 6, merge on,
                    ' thOutput "C:\out" and extension "tif", the target is
                    ' "C:\out\Merged-documents.tif"; with merge off and input "a.doc", it is
                    ' "C:\out\a.tif".
                    If settings_file_gen = 6 Then
                        output_file_type = 6
                        If is_merge_profile Then
                            output_file_name = thOutput & "\" & "Merged-documents"
                        Else
                            output_file_name = thOutput & "\" & Path.GetFileNameWithoutExtension(fileName)
                        End If
                        target_out_file = (output_file_name & "." & GetFileExtension())

                    ElseIf settings_file_gen = 3 AndAlso is_merge_profile = True Then
                        output_file_type = 1
                        output_file_name = thOutput
                        target_out_file = thOutput & "\" & Me.GetImageFileName() & "." & Me.GetFileExtension()
                    ElseIf settings_file_gen = 3 AndAlso is_merge_profile = False Then
                        output_file_type = 6
                        output_file_name = thOutput & "\" & Path.GetFileNameWithoutExtension(fileName)
                        target_out_file = output_file_name & "." & GetFileExtension()
                    Else
                        output_file_type = 1
                        output_file_name = thOutput
                        target_out_file = String.Empty
                    End If
                    ' A settings reader that failed has already ended the run and uninitialized
                    ' the SDK.
                    If Not thRunning Then
                        frame.applyProfileName(True)
                        Return
                    End If
                    ' On a False result, BIAPLastError is read to build the log message and to
                    ' check for code 57.
                    If BiAutoPrintThread.BIAPStartPrintingEx(thPrinter, fileName, output_file_type, output_file_name) Then
                        printing_result = True
                        If target_out_file <> String.Empty Then
                            frame.createLogFile("Printing was successful. Output file: " & target_out_file)
                        Else
                            frame.createLogFile("Printing was successful. Input file: " & fileName)
                        End If
                    Else
                        printing_result = False
                        frame.createLogFile("Error printing: " + fileName + ": " & BiAutoPrintThread.BIAPLastError & ": " & BiAutoPrintThread.BIAPGetErrorString(BiAutoPrintThread.BIAPLastError))
                        ' Code 57 skips moving the input, which leaves it in the input folder, and
                        ' stops the run after this file.
                        If BiAutoPrintThread.BIAPLastError = 57 Then
                            open_output_file = True
                        End If
                    End If

                    ' BIAPEndPrinting is called whether or not the start call succeeded.
                    If Not BiAutoPrintThread.BIAPEndPrinting() Then
                        frame.createLogFile("Error end printing: " + fileName + ": " & BiAutoPrintThread.BIAPLastError & ": " & BiAutoPrintThread.BIAPGetErrorString(BiAutoPrintThread.BIAPLastError))
                    End If

                    If Not open_output_file Then

                        Dim retry As Boolean = True
                        ' One counter per file, used by whichever move loop runs.
                        Dim retries As Integer = 0
                        If printing_result Then
                            While retry
                                Try
                                    If Not Directory.Exists(thProc) Then
                                        frame.createProcDirectory()
                                    End If
                                    Me.MoveTo(fileName, thProc)
                                    thConvCount += 1
                                    retry = False
                                Catch ex As IOException
                                    retry = True
                                    Thread.Sleep(1000)
                                    retries += 1
                                    If retries > 10 Then
                                        frame.createLogFile("Error: Could not move the locked file: " + fileName)
                                        thConvCount += 1
                                        retry = False
                                    End If
                                Catch ex As Exception
                                    frame.createLogFile("Error printing: The " & thProc & "\\ is not accessible for this user. Please contact the system administrator.")
                                    frame.applyProfileName(True)
                                    thRunning = False
                                    frame.updateStatus(thConvCount, thFailedCount, thRunning)
                                    BiAutoPrintThread.BIAPUnInitialize()
                                    Return
                                End Try
                            End While
                        Else
                            ' Same retry and abort rules as the success branch, but the file goes
                            ' to thFailed and thFailedCount is increased.
                            While retry
                                Try
                                    If Not Directory.Exists(thFailed) Then
                                        frame.createFailedDirectory()
                                    End If

                                    Me.MoveTo(fileName, thFailed)
                                    thFailedCount += 1
                                    retry = False
                                Catch ex As IOException
                                    retry = True
                                    Thread.Sleep(1000)
                                    retries += 1
                                    If retries > 10 Then
                                        frame.createLogFile("Error: Could not move the locked file: " + fileName)
                                        thFailedCount += 1
                                        retry = False
                                    End If
                                Catch ex As Exception
                                    frame.createLogFile("Error printing: The " + thFailed + "\\ is not accessible for this user. Please contact the system administrator.")
                                    frame.applyProfileName(True)
                                    thRunning = False
                                    frame.updateStatus(thConvCount, thFailedCount, thRunning)
                                    BiAutoPrintThread.BIAPUnInitialize()
                                    Return
                                End Try
                            End While
                        End If
                    End If
                    ' Or evaluates both operands; the checks have no side effects, so this behaves
                    ' the same as OrElse.
                    If thStop Or open_output_file Then
                        frame.createLogFile("Printing finished")
                        frame.applyProfileName(True)
                        thRunning = False
                        frame.updateStatus(thConvCount, thFailedCount, thRunning)
                        BiAutoPrintThread.BIAPUnInitialize()
                        Return
                    End If
                    ' Status is pushed after each file, so the form shows counts that are up to
                    ' date while the run is still going.
                    frame.updateStatus(thConvCount, thFailedCount, thRunning)
                    frame.applyProfileName(True)
                Else
                    ' Reached when the file was deleted between the directory listing and this
                    ' check.
                    frame.createLogFile("Error printing: " & fileName & " not found.")
                End If
            End If
        Next

        ' Normal end, reached after every listed file has been visited.
        frame.createLogFile("Finished printing")
        thRunning = False
        frame.updateStatus(thConvCount, thFailedCount, thRunning)
        BiAutoPrintThread.BIAPUnInitialize()
    End Sub

    ''' <summary>
    ''' Moves a file into destPath without overwriting: if the plain name is taken, it tries
    ''' "name(1).ext", "name(2).ext" and so on until it finds a free name. For example, if
    ''' report.txt and report(1).txt exist, the file becomes report(2).txt. Exceptions from
    ''' File.Move, such as an IOException on a locked source, reach the retry loops in runThread.
    ''' </summary>
    Sub MoveTo(sourceFileName As String, destPath As String)


        Dim fInfo As New FileInfo(sourceFileName)
        Dim destFileName As String = String.Empty

        If File.Exists(destPath & "\" & Path.GetFileName(sourceFileName)) Then
            Dim numberedFilename As Integer = 1


            ' The file exists so begin a loop to create a new file name
            ' with a number at the end so that we do not overwrite an existing file.

            Dim fName As String = Path.GetFileNameWithoutExtension(fInfo.Name)
            Dim fExt As String = Path.GetExtension(fInfo.Name)
            ' The loop starts from the plain name, which is known to exist, so the first pass
            ' always moves to a numbered name.
            destFileName = Path.Combine(destPath, fInfo.Name)
            While File.Exists(destFileName)
                Dim numberedName = String.Format("{0}({1})", fName, numberedFilename)
                numberedFilename += 1
                destFileName = Path.Combine(destPath, numberedName + fExt)
            End While

            ' Move the file with a new name.
            File.Move(sourceFileName, destFileName)

        Else
            ' Move the file without a name change.
            File.Move(sourceFileName, destPath & "\" & Path.GetFileName(sourceFileName))

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the printer has both multipage images and keeping existing files
    ''' turned on; runThread treats that case as merging all inputs into one output.
    ''' </summary>
    Function IsMergeProfile() As Boolean
        Dim is_merge_profile As Boolean = False
        Try
            Dim device_handle = BiDevmode.LoadBlackIceDEVMODE(thPrinter)

            ' And evaluates both settings calls, unlike AndAlso.
            If BiDevmode.IsMultipageImageEnabled(device_handle) And BiDevmode.IsKeepExistingFilesEnabled(device_handle) = True Then
                is_merge_profile = True
            End If
            BiDevmode.ReleaseBlackIceDEVMODE(device_handle)
            Return is_merge_profile

        Catch ex As Exception
            MessageBox.Show("Error: Is Merge Profile: " + ex.Message, "Auto-print VB.NET Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            thRunning = False
            frame.updateStatus(thConvCount, thFailedCount, thRunning)
            BiAutoPrintThread.BIAPUnInitialize()
            Return is_merge_profile
        End Try
    End Function

    ''' <summary>
    ''' Loads the printer's settings, reads the generation method and releases the handle; runThread
    ''' compares the result with 6 and 3.
    ''' </summary>
    Function GetFileGenMethod() As Integer
        Try
            Dim device_handle = BiDevmode.LoadBlackIceDEVMODE(thPrinter)
            Dim result_file_gen = BiDevmode.GetFileGenerationMethod(device_handle)
            BiDevmode.ReleaseBlackIceDEVMODE(device_handle)
            Return result_file_gen

        Catch ex As Exception
            MessageBox.Show("Error: Get file generation method: " + ex.Message, "Auto-print VB.NET Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            thRunning = False
            frame.updateStatus(thConvCount, thFailedCount, thRunning)
            BiAutoPrintThread.BIAPUnInitialize()
            ' -1 matches no method that runThread tests, so the caller falls into its default
            ' branch until the thRunning check stops the run.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Used only for merged output with method 3, to build the logged target name.
    ''' </summary>
    Function GetImageFileName() As String
        Try
            Dim device_handle = BiDevmode.LoadBlackIceDEVMODE(thPrinter)
            Dim result_img_file_name = BiDevmode.GetImageFileName(device_handle)
            BiDevmode.ReleaseBlackIceDEVMODE(device_handle)
            Return result_img_file_name

        Catch ex As Exception
            MessageBox.Show("Error: Get Image FileName: " + ex.Message, "Auto-print VB.NET Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            thRunning = False
            frame.updateStatus(thConvCount, thFailedCount, thRunning)
            BiAutoPrintThread.BIAPUnInitialize()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Extension appended after a dot to logged and output target names; on failure the empty
    ''' fallback is unused because the run stops first.
    ''' </summary>
    Function GetFileExtension() As String
        Try
            Dim device_handle = BiDevmode.LoadBlackIceDEVMODE(thPrinter)
            Dim result_file_ext = BiDevmode.GetFileExtension(device_handle)
            BiDevmode.ReleaseBlackIceDEVMODE(device_handle)
            Return result_file_ext

        Catch ex As Exception
            MessageBox.Show("Error: Get File Extension: " + ex.Message, "Auto-print VB.NET Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            thRunning = False
            frame.updateStatus(thConvCount, thFailedCount, thRunning)
            BiAutoPrintThread.BIAPUnInitialize()
            Return ""
        End Try
    End Function
End Class
