Option Compare Text

Imports System.Text

Public Class cString

    '-------------------------------------------------------------------------------
    ' Take off left hand side of string by the length specified
    '   eg strLeft ("THISISAFILE", 8) = "THISISAF"
    Public Shared Function strLeft(sString As String, iLength As Integer) As String
        ' Throws when iLength is negative or longer than sString, e.g. strLeft("ABC", 5); Nothing
        ' also throws.
        Dim strVal As String     ' Return value.

        strVal = sString.Substring(0, iLength) ' Extract substring.
        Return strVal                     ' Return extracted string.
    End Function

    '-------------------------------------------------------------------------------
    ' Take off right hand side of string by the length specified 
    '   eg strRight ("THISISAFILE", 3) = "ILE"
    Public Shared Function strRight(sString As String, iLength As Integer) As String
        Dim strVal As String     ' Return value.

        ' The start is Length - iLength, so "THISISAFILE" (length 11) with 3 gives Substring(8,
        ' 3).
        strVal = sString.Substring(sString.Length - iLength, iLength) ' Extract substring.
        Return strVal                     ' Return extracted string.
    End Function

    '---------------------------------------------------------------------------------
    Public Shared Sub AssignEmptyStringToNothingString(ByRef sString As String, bConvertToUpper As Boolean)
        ' In VB string comparison "" = Nothing is True, so both end as "".
        If sString = Nothing Then sString = ""
        If bConvertToUpper Then sString = sString.ToUpper()
    End Sub

    Public Shared Function CStrEx(s As Object, Optional BlankText As String = "") As String
        ' Whitespace-only input also yields BlankText; any other result is trimmed.
        If s Is Nothing OrElse String.IsNullOrEmpty(CStr(s)) OrElse CStr(s).Trim() = "" Then
            CStrEx = BlankText
        Else
            CStrEx = CStr(s).Trim()
        End If
        Return CStrEx
    End Function

    ''' <summary>
    ''' Add in code to work with the cWordWrap
    ''' To wordwrap some text in a lable text:
    ''' Example:
    ''' Label.Text = cWordWrap.WordWrap(Text, Width)
    ''' Example: Showing â¨ (i.e.  ) as a line break
    '''          Label1.text = cWordWrap.WordWrap("This should "  " rock", 7)
    '''          Would result in
    '''         This
    '''         should
    '''          rock
    ''' </summary>
    Public Class cWordWrap
        Public Shared Function WordWrap(text As String, width As Integer) As String
            Dim pos, [next] As Integer
            Dim sb As New StringBuilder()

            Try
                ' Lucidity check
                If width < 1 Then Return text

                ' parse each "line of text" in the text stream
                ' the "line of text" can be terminated by a cr/lf or just cr
                ' This will preserve blank lines
                pos = 0
                While pos < text.Length
                    ' Only LF ends a line; a CR before it stays in the line text and counts toward
                    ' width.
                    Dim eol As Integer = text.IndexOf("" & vbLf, pos)
                    If eol = -1 Then
                        ' With no LF left, eol and next both become text.Length, so the last line
                        ' runs to the end.
                        [next] = InlineAssignHelper(eol, text.Length)
                    Else
                        [next] = eol + ("" & vbLf).Length
                    End If

                    ' process the "line of text"
                    If eol > pos Then
                        Do
                            Dim len As Integer = eol - pos

                            ' do we need to break the line on a word boundary?
                            ' this is the bit that could be improved. It current
                            ' breaks a (n)sp at the width specified
                            If len > width Then
                                ' Here eol - pos > width, so pos + width lies before eol and
                                ' BreakLine reads inside the line.
                                len = BreakLine(text, pos, width)
                            End If

                            ' output that line dude, less eff'ing whitespace
                            sb.Append(text, pos, len)
                            ' Every output line ends with CRLF, including the last; empty text
                            ' returns "".
                            sb.Append(vbCrLf)

                            ' move on
                            ' yep, the if statement on the outer loop will nuke the original (n)cr/(n)lf
                            pos += len
                            ' Skips the whitespace at the break so the next line does not start
                            ' with it.
                            While pos < eol AndAlso Char.IsWhiteSpace(text.Chars(pos))
                                pos += 1
                            End While
                        Loop While eol > pos
                    Else
                        ' And just preserve the blank line
                        sb.Append(vbCrLf)
                    End If
                    pos = [next]
                End While

                Return sb.ToString()
            Catch exc As Exception
                ' Callers get a general Exception whose message ends with the original message.
                Throw New Exception(My.Resources.ResourcesNew.ERROR_Word_Wrapping_Error & exc.Message)
            End Try

        End Function

        Private Shared Function BreakLine(text As String, pos As Integer, max As Integer) As Integer
            Dim i As Integer = max
            ' For "This should rock" with max 7, the scan stops at the space at 4, backs over it
            ' and returns 4, giving "This". With no space in reach, the word is cut at max.
            While i >= 0 AndAlso Not Char.IsWhiteSpace(text.Chars(pos + i))
                i -= 1
            End While

            ' If no whitespace found, break splitting word at maximum width
            If i < 0 Then Return max

            ' Find last non-whitespace character
            While i >= 0 AndAlso Char.IsWhiteSpace(text.Chars(pos + i))
                i -= 1
            End While

            ' Return length of text before whitespace
            Return i + 1
        End Function

        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
            target = value
            Return value
        End Function
    End Class

End Class
