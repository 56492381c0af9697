' Stands in for the host's project variables (eBook InternalBooks CLS_ProjectVariableBAL, CLS_ProjectVariableInfo): rows of host_project_variables.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

    ''' <summary>A named setting of a program section; its value sits in the field of its ValueType (FECHA, NUMERO, TEXTO).</summary>
    Public Class CLS_ProjectVariableInfo
        Public Property Id As Integer
        Public Property ProgramName As String
        Public Property SectionName As String
        Public Property VariableName As String
        Public Property ClaveValue As String
        Public Property ValueType As String
        Public Property VariableType As String
        Public Property FechaValue As Date
        Public Property NumeroValue As Decimal
        Public Property TextoValue As String
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks

    Public Class CLS_ProjectVariableBAL
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>The variable of the program, section and name (any case), or Nothing.</summary>
        Public Function GetProjectVariable(ProgramName As String, SectionName As String, VariableName As String) As CLS_ProjectVariableInfo
            Return Rows(Of CLS_ProjectVariableInfo)(ConnectionString, "programname = @p AND sectionname = @s AND variablename = @v", "@p", ProgramName, "@s", SectionName, "@v", VariableName).FirstOrDefault
        End Function

        ''' <summary>Inserts the variable (Id 0) or updates it; returns its Id.</summary>
        Public Function Save(Info As CLS_ProjectVariableInfo) As Integer
            Return Store(ConnectionString, Info)
        End Function
    End Class

End Namespace
