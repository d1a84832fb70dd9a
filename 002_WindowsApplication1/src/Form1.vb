Imports System.IO

Public Class Form1

    Private InScope As Boolean

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' On an error, execution goes on at the next statement without reporting it.
        On Error Resume Next

        Dim Lines() As String = File.ReadAllLines("P:\Public\Apps\_.NET Projects\GarteFen Packing Partner\Packing Partner V3.2\Forms\LayoutFrm.vb")

        Dim sb As String = ""

        ' This starts as an empty array, so its length is 0 before the first method is added.
        Dim Methods(-1) As MethodStruct
        Dim Method As New MethodStruct
        Dim MethodName() As String = {}
        Dim MethodCode As String = ""
        Dim MethodEndString As String = ""

        Dim cnt As Integer
        For Each Line In Lines
            If Line.Contains("End Module") Or Line.Contains("End Class") Then
                '----------------------------------
                Array.Sort(Methods)
                '----------------------------------
                sb = sb.TrimEnd(CChar(vbCr), CChar(vbLf)) & vbCrLf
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
                    Dim M As String = Line.Substring(0, Line.IndexOf("("))
                    MethodName = M.Split(CChar(" "))
                    ' Reversing puts the name at index 0 and the keyword at index 1, whatever
                    ' modifiers or indent come first. For "    Private Sub Foo" this gives "Foo",
                    ' then "Sub".
                    Array.Reverse(MethodName)
                    '----------------------------------
                    Method = New MethodStruct
                    ' The keyword comes first in the sort key, so all Functions sort before
                    ' Properties, and Properties before Subs. For example, "SubFoo" sorts after
                    ' "FunctionBar".
                    Method.Name = MethodName(1) & MethodName(0)
                    ' The leading line break puts one blank line before each method when they are
                    ' emitted.
                    Method.Code = vbCrLf & Line.TrimEnd & vbCrLf
                    ' A method's body ends at the first line that contains "End Sub", "End
                    ' Function" or "End Property".
                    MethodEndString = "End " & MethodName(1)
                Else
                    '----------------------------------
                    If MethodEndString = "" Then
                        '----------------------------------
                        sb &= Line & vbCrLf
                    Else
                        '----------------------------------
                        If Line.Contains(MethodEndString) Then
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
                            End If
                        End If
                    End If
                End If

            End If
            '----------------------------------
        Next
        '----------------------------------
        txCode.Text = sb
        '----------------------------------
    End Sub

    ''' <summary>
    ''' A line only counts as a member header if it has a keyword, a space and a pair of
    ''' parentheses. So "End Sub" and a Property without parentheses are kept in place as plain
    ''' lines.
    ''' </summary>
    Private Function IsMethod(ByVal Line As String) As Boolean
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
