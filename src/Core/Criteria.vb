Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Conditions on a business class's fields, all of which a retrieved row must meet.
    ''' </summary>
    Public Class Criteria

        Friend ReadOnly Items As New List(Of String())

        ''' <summary>
        ''' Adds a condition: the field (named as the retrieved column), the operator ("LIKE" matches
        ''' the value anywhere in the field, case-insensitively) and the value.
        ''' </summary>
        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As String, ByVal unused As String)
            Items.Add(New String() {field, op, value})
        End Sub

    End Class

End Namespace
