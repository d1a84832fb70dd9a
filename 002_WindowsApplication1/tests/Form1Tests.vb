Imports System.IO
Imports Xunit

Public Class Form1Tests

    ''' <summary>
    ''' Path.Combine with a folder gives a single file inside that folder whose name is this whole
    ''' string, backslashes and colon included.
    ''' </summary>
    Const LayoutFile As String = "P:\Public\Apps\_.NET Projects\GarteFen Packing Partner\Packing Partner V3.2\Forms\LayoutFrm.vb"

    ''' <summary>
    ''' Shows Form1 with the given folder as the working directory, where the fixed path is one
    ''' file name under Mono, and returns what its text box holds.
    ''' </summary>
    Private Shared Function ShownText(Folder As String) As String
        ' The working directory is process-wide, so it is restored in Finally even when the form
        ' throws.
        Dim Before As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(Folder)
        Try
            Using Form As New WindowsApplication1.Form1
                ' Show raises the form's Load event before the text is read, and Using disposes
                ' the form afterwards.
                Form.Show()
                Return Form.Controls(0).Text
            End Using
        Finally
            Directory.SetCurrentDirectory(Before)
        End Try
    End Function

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub ShowsEachScopesMethodsOnceSortedAtItsEnd()
        Dim Folder As String = NewFolder()
        ' Resize holds a comment that looks like a Sub header and a multi-line lambda. Both must
        ' move together with Resize.
        File.WriteAllText(Path.Combine(Folder, LayoutFile), "Public Class Layout

    Private Size As Integer
    Public Delegate Sub Resized(ByVal NewSize As Integer)

    Public Sub Resize(ByVal NewSize As Integer)
        ' Like Sub Grow(NewSize), but without the check.
        AddHandler Changed, Sub(s, e)
                                Size += 1
                            End Sub
        Size = NewSize
    End Sub

    Public Function Area() As Integer
        Return Size * Size
    End Function

    Public ReadOnly Property Width() As Integer
        Get
            Return Size
        End Get
    End Property

End Class

Module Shapes

    Sub Draw()
    End Sub

    Function Count() As Integer
        Return 1
    End Function

    Delegate Sub Drawn()

End Module
".Replace(vbLf, vbCrLf))

        ' Sorted members are cut from where they stood and appended just before End Class or End
        ' Module. They are ordered by their whole header text (Public Function Area, Public
        ' ReadOnly Property Width, Public Sub Resize). Delegates stay in place, and in Shapes the
        ' removed members leave their blank lines behind.
        Assert.Equal("Public Class Layout

    Private Size As Integer
    Public Delegate Sub Resized(ByVal NewSize As Integer)

    Public Function Area() As Integer
        Return Size * Size
    End Function

    Public ReadOnly Property Width() As Integer
        Get
            Return Size
        End Get
    End Property

    Public Sub Resize(ByVal NewSize As Integer)
        ' Like Sub Grow(NewSize), but without the check.
        AddHandler Changed, Sub(s, e)
                                Size += 1
                            End Sub
        Size = NewSize
    End Sub
End Class

Module Shapes



    Delegate Sub Drawn()

    Function Count() As Integer
        Return 1
    End Function

    Sub Draw()
    End Sub
End Module
".Replace(vbLf, vbCrLf), ShownText(Folder))
    End Sub

    <Fact>
    Public Sub ShowsWhyWhenTheFileIsMissing()
        ' A missing file shows text naming it, rather than the form throwing.
        Assert.Contains("LayoutFrm.vb", ShownText(NewFolder()))
    End Sub

End Class
