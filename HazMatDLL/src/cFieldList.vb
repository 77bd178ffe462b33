''' <summary>
''' Holds a table name and an ordered list of enum members naming its columns, and renders them as
''' the column list of a SQLite SELECT. Subclasses supply the enum type. List builds the text,
''' converting each column whose name contains DATE from Unix epoch seconds into ISO-style text. The
''' default property qualifies a single column with the table name.
''' </summary>
Public MustInherit Class cFieldList(Of enumFields)
    Inherits List(Of enumFields)


    Private TableName As String = ""

    Public Sub New(ByVal TableName As String)
        ' TableName must not be Nothing, since Trim is called on it.
        Me.TableName = TableName.Trim
    End Sub
    Public Sub New(ByVal TableName As String, ByVal ParamArray Fields() As enumFields)



        Me.TableName = TableName.Trim
        Me.AddRange(Fields)


    End Sub

    Public Function List(Optional ByVal IncludeTableName As Boolean = True) As String

        ' An empty list selects every column as Table.*, even when IncludeTableName is False.
        If Me.Count = 0 Then Return TableName & ".*"

        Dim s As String = ""
        For Each Field As enumFields In Me

            If IncludeTableName Then
                If Field.ToString.ToUpper.Contains("DATE") Then
                    ' DATE is matched anywhere in the name and in any case, and the converted
                    ' value is aliased back to the bare column name so readers find it under the
                    ' same name.
                    s &= "strftime('%Y-%m-%dT%H:%M:%S:000',datetime(" & TableName & "." & Field.ToString & ", 'unixepoch')) as " & Field.ToString & " , "
                Else
                    s &= TableName & "." & Field.ToString & " , "
                End If
            Else
                If Field.ToString.ToUpper.Contains("DATE") Then
                    s &= "strftime('%Y-%m-%dT%H:%M:%S:000',datetime(" & Field.ToString & ", 'unixepoch')) as " & Field.ToString & " , "
                Else
                    s &= Field.ToString & " , "
                End If
            End If

        Next

        ' Strips the final " , " separator: "T.A , T.B , " loses its trailing spaces and then its
        ' comma, giving "T.A , T.B".
        Return s.TrimEnd(" "c).TrimEnd(","c)

    End Function


    Default Public ReadOnly Property QualifiedName(ByVal Field As enumFields) As String
        Get
            Return TableName & "." & Field.ToString
        End Get
    End Property


End Class
