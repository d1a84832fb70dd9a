Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' On an error, execution goes on at the next statement; the error is shown in place of the
        ' code.
        On Error Resume Next

        Dim Lines() As String = File.ReadAllLines("P:\Public\Apps\_.NET Projects\GarteFen Packing Partner\Packing Partner V3.2\Forms\LayoutFrm.vb")
        If Err.Number <> 0 Then txCode.Text = Err.Description : Exit Sub

        Dim sb As String = ""

        ' This starts as an empty array, so its length is 0 before the first method is added.
        Dim Methods(-1) As MethodStruct
        Dim Method As New MethodStruct
        Dim MethodName() As String = {}
        Dim MethodEndString As String = ""

        Dim cnt As Integer
        Dim Lambdas As Integer
        For Each Line In Lines
            If Line.Contains("End Module") Or Line.Contains("End Class") Then
                ' A header that never met its End line stays in place, with the lines after it but
                ' without the blank line put before it.
                If MethodEndString > "" Then sb &= Method.Code.Substring(2)
                MethodEndString = ""
                '----------------------------------
                Array.Sort(Methods)
                '----------------------------------
                sb = sb.TrimEnd(ControlChars.Cr, ControlChars.Lf) & vbCrLf
                '----------------------------------
                For Each Method In Methods
                    sb &= Method.Code
                Next
                '----------------------------------
                sb &= Line & vbCrLf
                ReDim Methods(-1)
            Else
                '----------------------------------
                If IsMethod(Line.Trim) Then
                    '----------------------------------
                    MethodName = Line.Substring(0, Line.IndexOf("(")).Split(" "c)
                    ' Reversing puts the name at index 0 and the keyword at index 1, whatever
                    ' modifiers or indent come first. For "    Private Sub Foo" this gives "Foo",
                    ' then "Sub".
                    Array.Reverse(MethodName)
                    '----------------------------------
                    If MethodEndString > "" Then sb &= Method.Code.Substring(2)
                    Method = New MethodStruct
                    ' The keyword comes first in the sort key, so all Functions sort before
                    ' Properties, and Properties before Subs. For example, "SubFoo" sorts after
                    ' "FunctionBar".
                    Method.Name = MethodName(1) & MethodName(0)
                    ' The leading line break puts one blank line before each method when they are
                    ' emitted.
                    Method.Code = vbCrLf & Line.TrimEnd & vbCrLf
                    ' A method's body ends at the first line that contains "End Sub", "End
                    ' Function" or "End Property" and closes no lambda.
                    MethodEndString = "End " & MethodName(1)
                Else
                    '----------------------------------
                    If MethodEndString = "" Then
                        '----------------------------------
                        sb &= Line & vbCrLf
                    Else
                        '----------------------------------
                        If Line.Contains(MethodEndString) AndAlso Lambdas = 0 Then
                            '----------------------------------
                            Method.Code &= Line & vbCrLf
                            '----------------------------------
                            cnt = Methods.Length
                            ReDim Preserve Methods(cnt)
                            Methods(cnt) = Method
                            '----------------------------------
                            MethodEndString = ""
                        Else
                            '----------------------------------
                            If MethodEndString > "" Then
                                '----------------------------------
                                Method.Code &= Line & vbCrLf
                                ' A multi-line lambda of the method's own kind ends with the same End line.
                                If System.Text.RegularExpressions.Regex.IsMatch(Line, "\b" & MethodName(1) & "\s*\([^)]*\)(\s+As\s+\S+)?\s*$") Then Lambdas += 1
                                If Line.Contains(MethodEndString) Then Lambdas -= 1
                            End If
                        End If
                    End If
                End If

            End If
            '----------------------------------
        Next
        '----------------------------------
        txCode.Text = sb
        If Err.Number <> 0 Then txCode.Text = Err.Description
        '----------------------------------
    End Sub

    ''' <summary>
    ''' A line only counts as a member header if it has a keyword, a space and a pair of
    ''' parentheses. So "End Sub", a comment and a Property without parentheses are kept in place
    ''' as plain lines.
    ''' </summary>
    Private Function IsMethod(ByVal Line As String) As Boolean
        If Line.StartsWith("'") Then Return False
        '-----------------------------------------------
        If Line Like "*Sub *(*)*" OrElse Line Like "*Function *(*)*" OrElse Line Like "*Property *(*)*" Then Return True
        '-----------------------------------------------
        Return False
        '-----------------------------------------------
    End Function

    Private Structure MethodStruct
        Implements IComparable(Of MethodStruct)

        Public Function CompareTo(other As MethodStruct) As Integer Implements IComparable(Of MethodStruct).CompareTo
            Return Name.CompareTo(other.Name)
        End Function

        Public Name As String
        Public Code As String

    End Structure

End Class
