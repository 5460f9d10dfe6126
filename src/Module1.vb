' Backs up a source folder tree into a destination folder. It copies only files whose destination
' copy is missing or older, and can be limited to files written within a set number of days. Main
' reads the source, destination, day limit and verbose flag from settings.txt beside the
' executable. It then walks the tree twice with Recursedir: pass 1 counts qualifying files and
' bytes into module fields, and pass 2 copies them while counting those totals down. All messages
' go through Logwrite into one timestamped log file per run.
Imports System.IO

Module Module1

    ''' <summary>
    ''' Captured once when the module initialises, so every Logwrite call in a run appends to the
    ''' same log file name.
    ''' </summary>
    Dim VarDate As DateTime = DateTime.Now
    ''' <summary>
    ''' Snapshots of the pass 1 totals; they stay fixed during pass 2 while the working copies are
    ''' counted down.
    ''' </summary>
    Dim filecountglobalstatic As Object
    Dim finalfilesizesglobal As Object

    Dim finalfilesizes As Long = 0
    Dim filecount As Object = 0
    Dim filecountglobal As Object = 0

    Dim filesizes As Long = 0
    ''' <summary>
    ''' Folder of the running assembly; settings.txt is read from here and the log is written here.
    ''' </summary>
    Dim localstore As Object = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location())
    Dim Logfile As String = Path.Combine(localstore, "backuplogfile-" & VarDate.ToString("yyMMdd") & "-" & VarDate.ToString("HHmmss") & ".txt")
    Dim SourceLocation As String
    Dim DestLocation As String
    Dim objWriter As System.IO.StreamWriter
    Dim objReader As StreamReader
    ''' <summary>
    ''' Negated day limit, for example -7 for a limit of 7; 0 turns the age filter off.
    ''' </summary>
    Dim OldFiles As Integer
    Public verboselogging As Boolean = False

    Sub Main()


        Try
            Dim fullReadPath As String = Path.Combine(localstore, "settings.txt")

            If File.Exists(fullReadPath) = True Then


                objReader = New StreamReader(fullReadPath)
                Dim ageLimitLine As String

                Try
                    SourceLocation = objReader.ReadLine()
                    DestLocation = objReader.ReadLine()
                    ageLimitLine = objReader.ReadLine()

                    Dim verboseline As String = objReader.ReadLine()
                    Dim verboseValue As Boolean = False
                    ' Verbose is on only when the fourth line parses as a Boolean true; a missing
                    ' line gives Nothing, TryParse fails and verbose stays off.
                    verboselogging = Boolean.TryParse(verboseline, verboseValue) AndAlso verboseValue
                Finally
                    objReader.Close()
                End Try

                Dim ageLimitDays As Integer = 0
                ' On a bad or missing third line OldFiles keeps its default of 0, so every file is
                ' eligible regardless of age.
                If Integer.TryParse(ageLimitLine, ageLimitDays) = False Then
                    Logwrite("3rd line in settings.txt is not an Integer!")
                Else
                    OldFiles = -ageLimitDays
                End If


                Logwrite("Source: " & SourceLocation & vbNewLine & "Destination: " & DestLocation)

                If Directory.Exists(SourceLocation) And Directory.Exists(DestLocation) Then

                    ' Pass 1 must run before pass 2, because its final step fills the totals that
                    ' pass 2 counts down from.
                    Recursedir(SourceLocation, 1)
                    Recursedir(SourceLocation, 2)

                    ' This tests the number of files found in pass 1.
                    If filecountglobalstatic = 0 Then
                        Logwrite("No file copying needed!")
                    Else
                        Logwrite("Done copying new files!")
                    End If
                Else
                    If Directory.Exists(SourceLocation) = True Then
                        Logwrite("destination location invalid! Edit settings.txt accordingly")
                    ElseIf Directory.Exists(DestLocation) = True Then
                        Logwrite("source location invalid! Edit settings.txt accordingly")
                    Else
                        Logwrite("both source and destination location invalid! Edit settings.txt accordingly")
                    End If
                End If
            Else
                Logwrite("no settings.txt file found!")
            End If
        Catch ex As Exception
            Logwrite("Exception caught 86:")
            Logwrite(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Walks one folder and its subfolders depth-first, handling child folders before the folder's
    ''' own files. Mode 1 accumulates the count and size of files that need copying. Mode 2 copies
    ''' those same files.
    ''' </summary>
    Private Sub Recursedir(ByVal Folder As String, ByVal mode As Integer)

        Dim tmpDate As Date

        Dim destFolder As String
        Dim destFile As String
        Dim progress As Object

        Try
            Dim SubFolder As String
            ' If subfolder enumeration fails, the error is logged and the files of this folder are
            ' still processed.
            For Each SubFolder In IO.Directory.GetDirectories(Folder)

                Call Recursedir(SubFolder, mode)
            Next
            'mode 2: saves the file
            'mode 1: checks if file is not yet saved AND (if the file is old OR all files are chosen)
        Catch ex As Exception
            Logwrite("Exception caught 100:")

        End Try


        Try
            Dim tmpFile As String
            For Each tmpFile In IO.Directory.GetFiles(Folder)

                If verboselogging = True Then
                    Logwrite("folder - " & Folder)
                    Logwrite("File - " & tmpFile)
                End If

                Try


                    Try 'to detect invalid characters
                        tmpDate = File.GetLastWriteTime(tmpFile)
                    Catch ex As Exception
                        Logwrite("Exception caught 119 tempdate:")
                        Logwrite(ex.Message & " - " & tmpFile & " - " & tmpFile.Length.ToString)
                    End Try

                    ' With a limit of 7 days, DateAdd gives now minus 7 days, so a file written 3
                    ' days ago passes and one written 10 days ago is skipped.
                    If OldFiles = 0 Or (DateAdd(DateInterval.Day, (OldFiles), Now) < tmpDate) Then

                        Dim strFolderName As String
                        ' Removes the source root to get the relative folder; for example, source
                        ' C:\Data and folder C:\Data\Docs\2 give \Docs\2, which becomes Docs\2 and
                        ' then DestLocation\Docs\2.
                        strFolderName = Replace(Folder, SourceLocation, "")

                        ' Leading directory separators are stripped so Path.Combine does not treat the
                        ' relative part as rooted and drop DestLocation.
                        While Left(strFolderName, 1) = Path.DirectorySeparatorChar
                            strFolderName = Mid(strFolderName, 2)
                        End While

                        Try
                            destFolder = System.IO.Path.Combine(DestLocation, strFolderName)
                        Catch ex As Exception
                            Logwrite("Exception caught 130 properpathname:")
                            Logwrite(ex.Message & " - " & DestLocation & " - " & strFolderName)
                        End Try

                        Try
                            destFile = System.IO.Path.Combine(destFolder, Path.GetFileName(tmpFile))

                            If verboselogging = True Then

                                Logwrite(tmpFile & " - " & File.GetLastWriteTime(tmpFile))
                                Logwrite(destFile & " - " & File.GetLastWriteTime(destFile))

                            End If

                            ' Or evaluates both sides, so GetLastWriteTime runs on a missing
                            ' destFile too; .NET returns a fixed placeholder date for a missing
                            ' file rather than throwing.
                            If File.Exists(destFile) = False Or File.GetLastWriteTime(tmpFile) > File.GetLastWriteTime(destFile) Then

                                If mode = 1 Then 'count the number of files and sum of filesizes

                                    ' filecount and filesizes are never reset, so they add up
                                    ' across all recursive calls of pass 1.
                                    filecount = filecount + 1
                                    Dim info = New FileInfo(tmpFile)
                                    filesizes = filesizes + info.Length
                                Else
                                    Try
                                        Logwrite("COPYING FILE " & tmpFile & " TO " & destFile)
                                        If Directory.Exists(destFolder) = False Then
                                            Directory.CreateDirectory(destFolder)
                                            Logwrite("create " & destFolder)
                                        End If

                                        ' Overwrite is needed because the destination may already
                                        ' hold an older copy.
                                        File.Copy(tmpFile, destFile, True)

                                    Catch z As Exception
                                        Logwrite(z.Message & " - " & "Error copying this file: " & tmpFile)
                                    End Try
                                    ' The remaining count and bytes are reduced whether or not the
                                    ' copy above succeeded.
                                    filecountglobal = filecountglobal - 1
                                    Dim info = New FileInfo(tmpFile)
                                    finalfilesizes = finalfilesizes - info.Length

                                    Logwrite("Still to go: " & filecountglobal.ToString & " file(s) - Copied " & tmpFile)
                                    ' Fraction of bytes handled so far; with 100 MB found and 25
                                    ' MB left, it is 0.75.
                                    progress = (finalfilesizesglobal - finalfilesizes) / finalfilesizesglobal

                                End If

                            End If
                        Catch ex As Exception
                            Logwrite("Exception caught 200 properfilename:")
                            Logwrite(ex.Message & " - " & destFolder & " - " & tmpFile)
                        End Try

                    End If

                Catch ex As Exception
                    Logwrite("Exception caught 217 if:")
                    Logwrite(ex.Message)
                End Try

            Next
        Catch ex As Exception
            Logwrite("Exception caught 227 for:")
            Logwrite(ex.Message)
        End Try
        ' Every nested mode 1 call runs this block when it finishes, so a Found line is logged per
        ' folder with running totals. The outermost call finishes last, leaving the totals for the
        ' whole tree.
        If mode = 1 Then
            finalfilesizes = filesizes
            finalfilesizesglobal = finalfilesizes
            filecountglobal = filecount
            filecountglobalstatic = filecountglobal


            Logwrite("Found " & filecount.ToString & " file(s) with a total size of " & GetFileSizeString(filesizes))
        End If

    End Sub
    ''' <summary>
    ''' Opens the log in append mode and closes it on every call, so each line is on disk before the
    ''' next step runs.
    ''' </summary>
    Private Sub Logwrite(ByVal input As String)

        objWriter = New StreamWriter(Logfile, True)
        objWriter.WriteLine(Now & ": " & input)
        objWriter.Close()

    End Sub
    ''' <summary>
    ''' Picks the largest binary unit (powers of 1024) that the size reaches and shows a whole
    ''' number of that unit. Negative sizes fall to Case Else and give an empty string.
    ''' </summary>
    Public Function GetFileSizeString(ByVal size As Long) As String
        GetFileSizeString = ""
        Dim temp As Long
        Try
            Select Case size
                Case Is >= 1099511627776 'terrabyte
                    ' Dividing with / gives a Double that is rounded when stored in the Long; for
                    ' example, 1,572,864 bytes is 1.5 MB, which rounds to 2 and shows as 2 MB.
                    temp = size / 1099511627776
                    GetFileSizeString = FormatNumber(temp, 0) & " TB"
                Case 1073741824 To 1099511627775 'gigabyte
                    temp = size / 1073741824
                    GetFileSizeString = FormatNumber(temp, 0) & " GB"
                Case 1048576 To 1073741823
                    temp = size / 1048576
                    GetFileSizeString = FormatNumber(temp, 0) & " MB"
                Case 1024 To 1048575
                    temp = size / 1024
                    GetFileSizeString = FormatNumber(temp, 0) & " KB"
                Case 0 To 1023
                    temp = size
                    GetFileSizeString = FormatNumber(temp, 0) & " bytes"
                Case Else
                    GetFileSizeString = ""
            End Select
        Catch
            GetFileSizeString = ""
        End Try
    End Function

End Module
