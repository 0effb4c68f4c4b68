Namespace Global.Fennoren.Shopaid

    ''' <summary>
    ''' Thrown by Option4Store when the store has no value of its own for that option.
    ''' </summary>
    Public Class Option4StoreNotFoundException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
