''' <summary>
''' Carries the outcome of an operation as an eRetval kind, a user message and separate debug text.
''' Error results get a "System Error: " marker at the front of the message when built. PrefixWith
''' and AppendWith change the message in place and return the same object, so calls can be chained.
''' The + operator builds a new result from two others.
''' </summary>
Public Class cRetval

    Public Type As eRetval
    Public Message As String
    Public DebugInfo As String

    Public Sub New()
        ' With no arguments the result is Valid, with empty message and debug text.
        MyClass.New(eRetval.Valid)
    End Sub

    Public Sub New(Type As eRetval)
        Me.Type = Type
        Message = ""
        DebugInfo = ""
        ' An Error built without a message still carries the marker text alone.
        If Type = eRetval.Error Then Message = "System Error: "
    End Sub

    Public Sub New(Type As eRetval, Message As String)
        MyClass.New(Type, Message, "")
    End Sub

    Public Sub New(Type As eRetval, Message As String, DebugInfo As String)
        Me.Type = Type
        Me.Message = Message
        Me.DebugInfo = DebugInfo
        If Type = eRetval.Error Then Me.Message = "System Error: " & Message
    End Sub

    ''' <summary>
    ''' With no arguments given, the loop never runs and the result is False.
    ''' </summary>
    Public Function TypeIsAnyOf(ParamArray Type() As eRetval) As Boolean
        For Each item In Type
            If item = Me.Type Then Return True
        Next
        Return False
    End Function

    Public Function IsInvalid() As Boolean
        Return Type = eRetval.Invalid
    End Function

    Public Function IsError() As Boolean
        Return Type = eRetval.Error
    End Function

    Public Function IsValid() As Boolean
        Return Type = eRetval.Valid
    End Function

    Public Function PrefixWith(PrefixToMessage As String) As cRetval
        ' A space is added so the prefix never runs into the existing message.
        If PrefixToMessage.EndsWith(" ") = False Then PrefixToMessage = PrefixToMessage & " "
        If Type = eRetval.Error Then
            ' The existing marker is removed first so it is not doubled: "System Error: disk full"
            ' prefixed with "Step 3" becomes "System Error: Step 3 disk full".
            If Message.Length >= "System Error: ".Length Then
                If Message.StartsWith("System Error: ") Then
                    Message = Message.Substring("System Error: ".Length)
                End If
            End If
            Message = "System Error: " & PrefixToMessage & Message
        Else
            Message = PrefixToMessage & Message
        End If
        Return Me
    End Function

    Public Function AppendWith(AppendMessage As String) As cRetval
        If Message.EndsWith("") = False Then Message = Message & ""
        Message += AppendMessage
        Return Me
    End Function

    Public Shared Operator +(r1 As cRetval, r2 As cRetval) As cRetval
        ' If only one side is Nothing, that other instance is returned itself, not a copy.
        If r1 Is Nothing And r2 Is Nothing Then Return Nothing
        If r1 Is Nothing Then Return r2
        If r2 Is Nothing Then Return r1

        Dim WordSeperator As String = ""
        Dim r3 As New cRetval(eRetval.Valid)
        ' The larger numeric eRetval wins and its text comes first; on a tie r2 leads. A newline
        ' goes between the two parts only when the leading part is not empty.
        If r1.Type > r2.Type Then
            r3.Type = r1.Type
            If r1.Message.Length > 0 Then WordSeperator = vbNewLine.ToString Else WordSeperator = ""
            r3.Message = r1.Message & WordSeperator & r2.Message
            If r1.DebugInfo.Length > 0 Then WordSeperator = vbNewLine.ToString Else WordSeperator = ""
            r3.DebugInfo = r1.DebugInfo & WordSeperator & r2.DebugInfo
        Else
            r3.Type = r2.Type
            If r2.Message.Length > 0 Then WordSeperator = vbNewLine.ToString Else WordSeperator = ""
            r3.Message = r2.Message & WordSeperator & r1.Message
            If r2.DebugInfo.Length > 0 Then WordSeperator = vbNewLine.ToString Else WordSeperator = ""
            r3.DebugInfo = r2.DebugInfo & WordSeperator & r1.DebugInfo
        End If
        Return r3
    End Operator

End Class
