Public Class ErrorHandler
    Public RaisedError As String


    ''' <summary>
    ''' Stores the flag as the text "True" or "False", then raises through Err, so this method never
    ''' returns normally.
    ''' </summary>
    Public Sub Raise(ByVal raisedError As Boolean, _
    ByVal errorNumber As Integer, ByVal source As String, _
    ByVal description As String, _
    ByVal helpFile As String, _
    ByVal helpContext As String)

        'Notify the Universal Error Handler Class, about the raised Error.
        Me.RaisedError = raisedError.ToString()


        'Pass the Error to the Visual Basic Err Object.
        Err.Raise(errorNumber, source, description, helpFile, helpContext)



    End Sub

    Public Shared Handler As New ErrorHandler
End Class
