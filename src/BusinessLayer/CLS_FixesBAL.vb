' Installs SQL functions in the database, one public method per function, by passing script text
' from the project resources to the data-layer object. Each method returns the integer that
' CreateOrAlterSQLFunction gives back. Any failure is rethrown as a new exception whose message
' starts with the class and method name. ConnectionString reads and writes the connection string
' on that same data-layer instance, which every create method uses.
Namespace BusinessLayer
    Public Class CLS_FixesBAL

#Region "METODOS PUBLICOS"

        ''' <summary>
        ''' Built once in the constructor and shared by all five create methods and the
        ''' ConnectionString property.
        ''' </summary>
        Protected FixesDAL As DataLayer.CLS_FixesDAL

        Public Sub New()
            FixesDAL = New DataLayer.CLS_FixesDAL()
        End Sub

        Public Function CreateSQLFunctionStringSplit() As Int32
            Try
                Return FixesDAL.CreateOrAlterSQLFunction(My.Resources.Function_SQL_String_Split)
            Catch ex As Exception
                ' Only the caught message text goes into the new exception. Me.GetType() gives the
                ' runtime type, so a subclass would produce, for example,
                ' "SubName.CreateSQLFunctionStringSplit: <message>" followed by a newline.
                Throw New Exception($"{Me.GetType().Name}.{ System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Same pattern as above, using the DateFromParts script resource.
        ''' </summary>
        Public Function CreateSQLFunctionDateFromParts() As Int32
            Try
                Return FixesDAL.CreateOrAlterSQLFunction(My.Resources.Function_SQL_DateFromParts)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{ System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        Public Function CreateSQLFunctionEOMonth() As Int32
            Try
                Return FixesDAL.CreateOrAlterSQLFunction(My.Resources.Function_SQL_EOMonth)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{ System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function


        ''' <summary>
        ''' Same pattern, using the Round_SAT script resource.
        ''' </summary>
        Public Function CreateSQLFunctionRoundSAT() As Int32
            Try
                Return FixesDAL.CreateOrAlterSQLFunction(My.Resources.Function_SQL_Round_SAT)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{ System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        Public Function CreateSQLFunctionLimitPrecision() As Int32
            Try
                Return FixesDAL.CreateOrAlterSQLFunction(My.Resources.Function_SQL_Limit_Precision)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{ System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' Has no storage of its own, so a value set here is the one the data-layer object holds.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return FixesDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                FixesDAL.ConnectionString = value
            End Set
        End Property

#End Region


    End Class

End Namespace
