' Supplies the Guardata product name and maps option keys to work for the base executor; "GAV"
' runs the text-layout import for one branch id taken from the first extra parameter.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer

Namespace Classes
    Public Class CLS_Execute
        Inherits CLS_BaseExecute
        Protected Overrides ReadOnly Property ProductName As String
            Get
                Return "Guardata"
            End Get
        End Property

        ''' <summary>
        ''' Keys arrive upper-cased and trimmed from the base class. "CHK" and unknown keys throw,
        ''' and ExecuteOption turns that into a failed response.
        ''' </summary>
        Protected Overrides Sub MenuOptions(OptionKey As String)
            Select Case OptionKey
                Case "CHK"
                    Throw New NotImplementedException("No implementado. (En desarrollo...)")
                Case "GAV"
                    PerformImportacionLayoutTxt()
                Case Else
                    Throw New Exception($"No se encontró la opción [{OptionKey}].")
            End Select
        End Sub

        Private Sub PerformImportacionLayoutTxt()
            Dim ImportLayoutTxt As CLS_ImportLayoutTxt

            Try
                'Validar que se haya recibido el parámetro adicional de la sucursal
                If ParameterList Is Nothing OrElse ParameterList.Count <= 0 Then Throw New Exception("No se recibió el Id de la sucursal.")
                ' The first extra parameter must be numeric and above zero: "3" passes, while "0"
                ' and "abc" fail. CInt then rounds fractional input, so "2.5" becomes 2.
                If Not IsNumeric(ParameterList(0)) OrElse (IsNumeric(ParameterList(0)) AndAlso CDbl(ParameterList(0)) <= 0) Then Throw New Exception($"El Id de sucursal no es válido: [{ParameterList(0)}]")

                'Instanciar la clase encargada de hacer la importación
                ImportLayoutTxt = New CLS_ImportLayoutTxt With {
                    .ExecutionPath = Me.ExecutionPath
                }

                ImportLayoutTxt.Import_by_sucursal(CInt(ParameterList(0)))
                ' Success is written to the shared response; failures are rethrown with this
                ' method's name as prefix.
                Response.OK = True
                Response.Description = "Importación ejecutada correctamente."
            Catch ex As Exception
                Throw New Exception($"PerformImportacionLayoutTxt: {ex.Message}")
            End Try
        End Sub
    End Class
End Namespace
