''' <summary>
''' Reorders the Sub, Function and Property blocks of a Visual Basic source file named on the
''' command line. It gathers them at the end of each Class or Module in sorted order, between marker
''' comments. Form1_Load reads the switches, backs the file up to a ".undo" copy and calls
''' SortMethods. SortMethods walks the file line by line: most lines go straight into the shared
''' Code builder through AddLine, while each method and the comments just above it go into a
''' MethodStruct array. That array is sorted and flushed when an End Class or End Module line is
''' reached. With -d the result is shown in txCode instead of being written back, and with -r the
''' backup is restored.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' "End" is listed so that closing lines resolve to "End" and not to a block kind; Class and
    ''' Module are not listed, so their header lines pass through as ordinary lines.
    ''' </summary>
    Dim KeyWords() As String = Split("End Enum Structure Interface Delegate Declare Sub Function Property", " ")
    ''' <summary>
    ''' Prefix characters for Sub, Function and Property in that order. The default gives all three
    ''' the same prefix, so methods sort by the text after their keyword alone, while "-sCAB" puts
    ''' Properties first, then Subs, then Functions.
    ''' </summary>
    Dim SortOrder() As Char = "AAA"
    Dim TrimChrs() As Char = " " & vbTab
    ''' <summary>
    ''' Output text, filled by SortMethods and AddLine and written or shown only once the whole file
    ''' has been processed.
    ''' </summary>
    Dim Code As New System.Text.StringBuilder
    Dim Filename As String = ""
    Dim ShowMe As Boolean = False
    Dim Revert As Boolean = False

    Private Structure MethodStruct
        Implements IComparable(Of MethodStruct)

        ''' <summary>
        ''' Kind prefix followed by the header text after the keyword; CompareTo uses nothing else.
        ''' </summary>
        Dim Sort As String
        ''' <summary>
        ''' The header, body and End line, plus any comment lines that came directly before the
        ''' header, each line ending in vbCrLf.
        ''' </summary>
        Dim Code As String
        Public Function CompareTo(other As MethodStruct) As Integer Implements System.IComparable(Of MethodStruct).CompareTo
            Return Sort.CompareTo(other.Sort)
        End Function

    End Structure

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        On Error Resume Next
        For Each Arg As String In My.Application.CommandLineArgs
            Select Case Arg.Substring(0, 2)
                Case "-f"
                    ' Strips the quotes from a quoted path.
                    Filename = Arg.Substring(2).Trim(Chr(34))
                Case "-s"
                    SortOrder = Arg.Substring(2)
                Case "-d"
                    ShowMe = True
                Case "-r"
                    Revert = True
            End Select
        Next

        If Revert Then
            ' Puts back the copy saved before an earlier sort run.
            IO.File.Copy(Filename & ".undo", Filename, True)
            Me.Close()

        ElseIf ShowMe Then
            ' In display mode no backup is taken and nothing is written, and marker comments
            ' appear around each block.
            SortMethods()
            Me.Show()

        Else
            Err.Clear()
            IO.File.Copy(Filename, Filename & ".undo", True)
            ' With no backup made, the file is left as it is.
            If Err.Number = 0 Then SortMethods()
            Me.Close()
        End If


    End Sub


    Private Sub SortMethods()

        On Error Resume Next

        Dim InMethod As Boolean
        Dim InCode As Boolean
        Dim Bodiless As Boolean
        Dim Lambdas As Integer
        Dim I As Integer
        Dim MethCode() As MethodStruct = New MethodStruct() {}
        Dim Method As New MethodStruct
        Dim MSort As String = ""
        Dim CurrentMethod As String = ""
        Dim CurrentDef As String = ""
        Dim Cmt As String = ""
        ' Continued lines are joined with a placeholder so that a multi-line header is matched and
        ' sorted as one line; the loop splits on vbCrLf, and the breaks are restored after the
        ' loop.
        Dim CodeList As String = IO.File.ReadAllText(Filename).Replace(" _" & vbCrLf, "~@~")

        For Each CodeLine As String In Split(CodeList, vbCrLf)
            ' Marker lines from an earlier run are dropped, so sorting an already sorted file does
            ' not stack markers.
            If CanProcess(CodeLine) Then
                CurrentDef = LineDef(CodeLine.Trim(TrimChrs))

                ' A MustOverride member, or a property whose next line is no Get or Set, has no End
                ' line: its block is the header alone.
                If Bodiless AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(CodeLine, "^\s*(\w+\s+)*[GS]et\b") Then
                    If ShowMe Then
                        Method.Code &= "'End " & CurrentMethod & "...." & vbCrLf
                    End If
                    ' Stores the header-only block; the current line then falls through to the
                    ' normal handling below.
                    I = MethCode.Length
                    ReDim Preserve MethCode(I)
                    MethCode(I) = Method
                    InCode = False
                End If
                Bodiless = False

                ' Declare and Delegate lines are single statements, so they go straight to the
                ' output and are never sorted.
                If IsDeclare(CurrentDef) Then
                    AddLine(CodeLine, Cmt)

                ElseIf InMethod Then
                    Code.Append(CodeLine & vbCrLf)
                    If CodeLine.Contains("End " & CurrentMethod) Then
                        If ShowMe Then
                            Code.Append("'End " & CurrentMethod & "...." & vbCrLf)
                        End If
                        InMethod = False
                    End If

                ElseIf IsDefine(CodeLine, CurrentDef) Then
                    CurrentMethod = CurrentDef
                    If ShowMe Then
                        Code.Append("'Begin " & CurrentMethod & "...." & vbCrLf)
                    End If
                    AddLine(CodeLine, Cmt)
                    InMethod = True

                ElseIf InCode Then
                    Method.Code &= CodeLine & vbCrLf
                    ' A multi-line lambda of the method's own kind ends with the same End line.
                    If System.Text.RegularExpressions.Regex.IsMatch(CodeLine, "\b" & CurrentMethod & "\s*\([^)]*\)(\s+As\s+\S+)?\s*$") Then
                        Lambdas += 1
                    ElseIf CodeLine.Contains("End " & CurrentMethod) AndAlso Lambdas > 0 Then
                        Lambdas -= 1
                    ElseIf CodeLine.Contains("End " & CurrentMethod) Then
                        If ShowMe Then
                            Method.Code &= "'End " & CurrentMethod & "...." & vbCrLf
                        End If
                        I = MethCode.Length
                        ReDim Preserve MethCode(I)
                        MethCode(I) = Method
                        InCode = False
                    End If

                ElseIf IsMethod(CodeLine, CurrentDef, MSort) Then
                    CurrentMethod = CurrentDef
                    Method = New MethodStruct
                    Method.Sort = MSort
                    If ShowMe Then
                        Method.Code = "'Begin " & CurrentMethod & "...." & vbCrLf
                    End If
                    If Cmt > "" Then
                        Method.Code &= Cmt
                        Cmt = ""
                    End If
                    Method.Code &= CodeLine & vbCrLf
                    InCode = True
                    ' Flags a header that may have no End line; the next line decides it above.
                    Bodiless = CurrentDef = "Property" OrElse CodeLine.Contains("MustOverride")

                ElseIf IsComment(CodeLine) Then
                    ' Comments are held until the next emitted line or method, so a method's
                    ' leading comments move with it.
                    Cmt &= CodeLine & vbCrLf

                ElseIf IsScopeEnd(CodeLine) Then
                    Array.Sort(MethCode)
                    Code.Append(vbCrLf)
                    Code.Append("'Begin sorted methods **********" & vbCrLf)
                    For Each Method In MethCode
                        Code.Append(Method.Code & vbCrLf)
                    Next
                    ' Drops the final newline left by the last method's code, if there is one.
                    If MethCode.Length > 0 Then Code.Length -= 2
                    Code.Append("'End sorted methods ************" & vbCrLf)
                    Code.Append(vbCrLf)
                    AddLine(CodeLine, Cmt)
                    ' Cleared so that a later class or module in the same file gets its own sorted
                    ' group.
                    MethCode = New MethodStruct() {}

                ElseIf CodeLine > "" Then
                    AddLine(CodeLine, Cmt)

                Else
                    Code.Append(vbCrLf)
                End If
            End If
        Next

        Code.Replace("~@~", " _" & vbCrLf)
        ' Each pass turns every run of three line breaks into two; the loop stops when a pass
        ' shortens nothing, leaving at most one blank line in a row.
        Do
            I = Code.Length
            Code.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        Loop Until Code.Length >= I

        If ShowMe Then
            txCode.Text = Code.ToString
        Else
            IO.File.WriteAllText(Filename, Code.ToString)
        End If

    End Sub

    Private Function CanProcess(Line As String) As Boolean
        Return Not (Line.Contains("'Begin sorted methods") OrElse Line.Contains("'End sorted methods"))
    End Function


    ''' <summary>
    ''' Returns the first space-separated word found in KeyWords before any comment, or Nothing if
    ''' none. "End" is in the list, so "End Sub" yields "End" and is never read as a start.
    ''' </summary>
    Private Function LineDef(Line As String) As String

        On Error Resume Next

        For Each Key As String In Line.Split(" ")
            If Key.StartsWith("'") Then Exit For
            If KeyWords.Contains(Key) Then
                Return Key
            End If
        Next

    End Function


    ''' <summary>
    ''' Writes any pending comments before the line and clears the caller's buffer through ByRef.
    ''' </summary>
    Private Sub AddLine(Line As String, ByRef Cmt As String)
        If Cmt > "" Then
            Code.Append(Cmt)
            Cmt = ""
        End If
        Code.Append(Line & vbCrLf)
    End Sub


    Private Function IsScopeEnd(Line As String) As Boolean
        Return Line.Contains("End Module") OrElse Line.Contains("End Class")
    End Function


    Private Function IsComment(Line As String) As Boolean
        Return Line.TrimStart(vbTab, " ").StartsWith("'")
    End Function


    Private Function IsDeclare(Def As String) As Boolean
        Return Def = "Delegate" OrElse Def = "Declare"
    End Function


    Private Function IsDefine(Line As String, Def As String) As Boolean

        On Error Resume Next

        ' A Sub or Function is kept in place only when its header carries DllImport; every other
        ' one reaches IsMethod and is sorted.
        If Def = "Function" OrElse Def = "Sub" Then
            Return Line.Contains("DllImport")

        ElseIf Def = "Enum" OrElse Def = "Structure" OrElse Def = "Interface" Then
            Return True
        End If

    End Function


    ''' <summary>
    ''' Returns True for Sub, Function and Property headers and builds their sort key; any other
    ''' kind returns False with an empty key.
    ''' </summary>
    Private Function IsMethod(Line As String, Def As String, ByRef Sort As String) As Boolean

        On Error Resume Next

        Sort = ""
        If Def = "Sub" Then
            Sort = SortOrder(0)
        ElseIf Def = "Function" Then
            Sort = SortOrder(1)
        ElseIf Def = "Property" Then
            Sort = SortOrder(2)
        End If

        If Sort > "" Then
            ' For "Public Function GetX() As Integer" and the default order, Ix lands just after
            ' "Function", so the key is "A GetX() As Integer".
            Dim Ix As Integer = Line.IndexOf(Def) + Def.Length
            Sort &= Line.Substring(Ix, Line.Length - Ix)
            Return True

        Else
            Return False
        End If
    End Function


End Class
