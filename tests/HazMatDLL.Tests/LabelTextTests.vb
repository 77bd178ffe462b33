''' <summary>
''' Checks that word wrapping breaks "This should rock" at width 7 into three CrLf-ended lines.
''' </summary>
Public Class LabelTextTests

    <Fact>
    Public Sub WordWrapBreaksAtTheLastSpaceThatFits()
        Assert.Equal("This" & vbCrLf & "should" & vbCrLf & "rock" & vbCrLf, cString.cWordWrap.WordWrap("This should rock", 7))
    End Sub

End Class
