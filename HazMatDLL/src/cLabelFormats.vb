Option Compare Text

Public Class cLabelFormats

    ''' <summary>
    ''' Under Option Compare Text, "i" and "e" also match. Any other input, including Nothing, gives
    ''' NotSet.
    ''' </summary>
    Public Shared Function IOrEToEnum(IOrE As String) As cEnums.eIntExt

        Select Case IOrE
            Case "I" : Return cEnums.eIntExt.Internal
            Case "E" : Return cEnums.eIntExt.External
            Case Else : Return cEnums.eIntExt.NotSet
        End Select

    End Function

End Class
