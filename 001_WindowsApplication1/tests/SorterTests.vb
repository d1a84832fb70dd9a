Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class SorterTests

    ''' <summary>
    ''' Original is the unsorted input. It mixes sortable members with an enum, a delegate, a
    ''' DllImport declaration and a module whose closing comment must stay put. Beta's header and
    ''' the DllImport attribute use line continuations, and Zeta holds a multi-line lambda. Replace
    ''' turns the literal's line feeds into CRLF, so every comparison is against CRLF text.
    ''' </summary>
    Shared ReadOnly Original As String = "Imports System.Runtime.InteropServices

Public MustInherit Class Demo

    Private Count As Integer
    Public Property Label As String

    ' This Sub comes last.
    Public Sub Zeta()
        Dim Bump As Action = Sub()
                                 Count += 1
                             End Sub
        Bump()
    End Sub

    Public MustOverride Sub Reset()


    Public Enum Kind
        One
        Two
    End Enum

    Public Function Alpha() As Integer
        Return Count
    End Function

    Public Property Middle As Integer
        Get
            Return Count
        End Get
        Set(value As Integer)
            Count = value
        End Set
    End Property

    Public Delegate Sub Done()

    <DllImport(""libc"")> _
    Public Shared Function getpid() As Integer
    End Function

    Public Sub Beta(ByVal a As Integer, _
                    ByVal b As Integer)
        Count = a + b
    End Sub

End Class

Module Helpers

    Sub Omega()
    End Sub

    Function Gamma() As String
        Return """"
    End Function

    ' Helpers ends here.
End Module
".Replace(vbLf, vbCrLf)

    ''' <summary>
    ''' Sorted is the expected result. The enum, delegate and DllImport declaration stay above a
    ''' marked block, and inside it the Subs, Functions and Properties appear alphabetically, each
    ''' carrying its leading comment. Compared with Original, the doubled blank line after Reset is
    ''' gone and one extra blank line follows End Module.
    ''' </summary>
    Shared ReadOnly Sorted As String = "Imports System.Runtime.InteropServices

Public MustInherit Class Demo

    Private Count As Integer

    Public Enum Kind
        One
        Two
    End Enum

    Public Delegate Sub Done()

    <DllImport(""libc"")> _
    Public Shared Function getpid() As Integer
    End Function

'Begin sorted methods **********
    Public Function Alpha() As Integer
        Return Count
    End Function

    Public Sub Beta(ByVal a As Integer, _
                    ByVal b As Integer)
        Count = a + b
    End Sub

    Public Property Label As String

    Public Property Middle As Integer
        Get
            Return Count
        End Get
        Set(value As Integer)
            Count = value
        End Set
    End Property

    Public MustOverride Sub Reset()

    ' This Sub comes last.
    Public Sub Zeta()
        Dim Bump As Action = Sub()
                                 Count += 1
                             End Sub
        Bump()
    End Sub
'End sorted methods ************

End Class

Module Helpers

'Begin sorted methods **********
    Function Gamma() As String
        Return """"
    End Function

    Sub Omega()
    End Sub
'End sorted methods ************

    ' Helpers ends here.
End Module

".Replace(vbLf, vbCrLf)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random temp folder.
    ''' </summary>
    ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ReadOnly Demo As String = Path.Combine(Folder, "Demo.vb")

    ''' <summary>
    ''' Every test starts with the unsorted text in Demo.vb.
    ''' </summary>
    Public Sub New()
        File.WriteAllText(Demo, Original)
    End Sub

    ''' <summary>
    ''' Starts the built program as a user does: mono, the arguments, the display that xvfb-run set.
    ''' </summary>
    Private Function Start(Arguments As String) As Process
        ' The assembly path is quoted so that a path containing spaces stays one argument.
        ' WorkingDirectory lets "-fDemo.vb" name the file relative to Folder.
        Return Process.Start(New ProcessStartInfo("mono", """" & GetType(WindowsApplication1.Form1).Assembly.Location & """ " & Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False})
    End Function

    Private Sub Run(Arguments As String)
        Using Program As Process = Start(Arguments)
            ' WaitForExit returns False after 30 seconds, which fails the test instead of letting
            ' it hang.
            Assert.True(Program.WaitForExit(30000))
        End Using
    End Sub

    Private Shared Function Output(Command As String, Arguments As String) As String
        ' Standard output is read to the end before waiting, because waiting first can deadlock
        ' when the tool fills the pipe. The result is returned by assigning to the function name.
        Using Tool As Process = Process.Start(New ProcessStartInfo(Command, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Output = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
        End Using
    End Function

    <Fact>
    Public Sub SortWritesUndoAndSortsEachScopeOnce()
        Run("-fDemo.vb")
        Assert.Equal(Original, File.ReadAllText(Demo & ".undo"))
        Assert.Equal(Sorted, File.ReadAllText(Demo))

        ' A second run over already-sorted text must not sort or wrap the marked blocks again.
        Run("-fDemo.vb")
        Assert.Equal(Sorted, File.ReadAllText(Demo))

        ' A full disk takes no backup, so the file stays as it is.
        File.Delete(Demo & ".undo")
        ' The earlier runs sorted Demo.vb, so it is reset, and the old undo file is deleted so
        ' that ln can create the link.
        File.WriteAllText(Demo, Original)
        ' Linking the undo path to /dev/full makes every write to it fail with "no space".
        Process.Start("ln", "-s /dev/full " & Demo & ".undo").WaitForExit()
        Run("-fDemo.vb")
        Assert.Equal(Original, File.ReadAllText(Demo))
    End Sub

    <Fact>
    Public Sub SortOrderPutsFunctionsThenSubsThenProperties()
        ' The expected list below shows the order that -sBAC selects: within each scope, functions
        ' first, then subs, then properties, each group alphabetical.
        Run("-fDemo.vb -sBAC")
        ' Only headers indented exactly four spaces, with optional Public and MustOverride, match.
        ' This leaves out Shared getpid, the delegate, the enum and the indented lambda.
        Dim Names = From Header In Regex.Matches(File.ReadAllText(Demo), "^    (?:Public )?(?:MustOverride )?(?:Sub|Function|Property) (\w+)", RegexOptions.Multiline).Cast(Of Match)()
                    Select Header.Groups(1).Value
        Assert.Equal({"Alpha", "Beta", "Reset", "Zeta", "Label", "Middle", "Gamma", "Omega"}, Names)
    End Sub

    <Fact>
    Public Sub PreviewShowsMarkedBlocksAndLeavesTheFile()
        ' -d opens a preview window instead of writing the file.
        Using Program As Process = Start("-d -fDemo.vb")
            Try
                ' --sync blocks until a window with this title exists, then prints its id.
                Dim Window As String = Output("xdotool", "search --sync --name ""Method Sorter""").Trim()
                Dim Shown As String = ""
                ' The text box may not be filled, and the clipboard may not be ready, on the first
                ' try. The loop therefore retries up to 20 times, 250 ms apart, and timeout stops
                ' xclip from blocking on an empty clipboard.
                For Tries As Integer = 1 To 20
                    Output("xdotool", "key --window " & Window & " ctrl+a ctrl+c")
                    Threading.Thread.Sleep(250)
                    Shown = Output("timeout", "5 xclip -o -selection clipboard")
                    If Shown > "" Then Exit For
                Next

                ' The preview wraps each member kind in 'Begin Kind....' and 'End Kind....' lines.
                Assert.Contains("'Begin Enum...." & vbCrLf & "    Public Enum Kind", Shown)
                Assert.Contains("'Begin Property...." & vbCrLf & "    Public Property Label As String" & vbCrLf & "'End Property....", Shown)
                ' Removing every marker line together with its CRLF must leave exactly the Sorted
                ' text.
                Assert.Equal(Sorted, Regex.Replace(Shown, "'(Begin|End) \w+\.\.\.\.\r\n", ""))
                Assert.False(Program.HasExited)
            Finally
                ' Kill runs in Finally so that the window never outlives a failed assertion.
                Program.Kill()
            End Try
        End Using
        ' A preview must neither change the file nor create an undo copy.
        Assert.Equal(Original, File.ReadAllText(Demo))
        Assert.False(File.Exists(Demo & ".undo"))
    End Sub

    <Fact>
    Public Sub RevertRestoresTheUndoCopyOnlyWhenThereIsOne()
        ' With no undo copy present, -r must leave the file unchanged.
        Run("-r -fDemo.vb")
        Assert.Equal(Original, File.ReadAllText(Demo))

        ' Sorting writes the undo copy, and -r then restores Original from it.
        Run("-fDemo.vb")
        Run("-r -fDemo.vb")
        Assert.Equal(Original, File.ReadAllText(Demo))
    End Sub

End Class
