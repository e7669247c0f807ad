''' <summary>
''' Offers Clear, Save and Restore methods and Text and Html properties that keep no state: each
''' method does nothing, both getters return an empty string, and setters discard their value.
''' </summary>
Public Class SelectionClass
    Public Sub Clear()
    End Sub
    Public Sub Save()
    End Sub
    Public Sub Restore()
    End Sub


    Public Property Text() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property Html() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
End Class
