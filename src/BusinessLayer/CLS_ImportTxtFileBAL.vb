' Reads pipe-delimited text files line by line into lists of CLS_gMaestraInfo records, then moves
' each consumed file into a monthly subfolder of a processed directory. The four import methods
' follow one pattern: open the file with the system default encoding, split each line on "|",
' check the field count, map fixed column positions through GetStringValue, GetDecimalValue and
' ParseDate, close the reader, then move the file. ImportTxtFileBrinoTix adds per-field checks
' through StringRequiredValidation, IntValidation and StringLenghtValidation, which read the
' msgerror field it sets for each line so their messages name the failing record. A layout error
' aborts the whole file and leaves it where it was.
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DALFactory
Imports LORVAVEX.PROCNASA.Reglas
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.AccessLayer
Imports System.IO
Imports System.Text
Namespace BusinessLayer
Public Class CLS_ImportTxtFileBAL
    ''' <summary>
    ''' Raw text of the line ImportTxtFileBrinoTix is reading; it is instance state, so it keeps the
    ''' last line read after the call returns.
    ''' </summary>
    Private StrData As String = ""

    ''' <summary>
    ''' Prefix "Fallo el registro: &lt;line&gt;" built per line by ImportTxtFileBrinoTix and
    ''' prepended by the validation helpers to their errors; it keeps its last value between calls,
    ''' so calling a validator directly reuses whatever line was read last.
    ''' </summary>
    Private msgerror As String = ""
    Public Property ConnectionString As String
    ''' <summary>
    ''' ConnectionString is taken from CONFIG only when that value is not blank; otherwise it stays
    ''' Nothing until a caller sets it.
    ''' </summary>
    Public Sub New()
        If Not String.IsNullOrWhiteSpace(CONFIG.SystemConnectionString) Then
            ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub
    ''' <summary>
    ''' Each accepted line becomes one record with columns 1 to 23 mapped by position; ErrorPath is
    ''' not read here.
    ''' </summary>
    Public Function ImportTxtFile(FilePath As String, ProcessedPath As String, ErrorPath As String) As List(Of CLS_gMaestraInfo)
        Dim gMaestraLst As New List(Of CLS_gMaestraInfo)

        If Not String.IsNullOrEmpty(FilePath) Then
            Dim FileInfo As New FileInfo(FilePath)
            Dim FilePathRead As String = FileInfo.FullName
            Dim StreamReader As StreamReader = Nothing
            Try

                ' A path that does not exist returns the empty list without error and moves
                ' nothing.
                If File.Exists(FilePath) Then
                    StreamReader = New StreamReader(FilePathRead, Encoding.Default)
                    If StreamReader IsNot Nothing Then
                        While Not StreamReader.EndOfStream
                            Dim Data As String = StreamReader.ReadLine

                            If Not Data Is Nothing Then
                                ' Lines are expected to start with "|", so element 0 is the empty
                                ' text before it and the version sits at index 1;
                                ' StringSplitOptions.None keeps empty fields so positions never
                                ' shift.
                                Dim DataFile As String() = Data.Split(New String() {"|"}, StringSplitOptions.None)
                                ' Needs at least 26 elements, so every index read below (1 to 23)
                                ' exists; a shorter line throws and stops the whole file,
                                ' including records already read.
                                If (DataFile.Length - 2) >= 24 Then
                                    ' Lines whose version is not 4.0, 3.3 or 3.2 are skipped
                                    ' without error and do not count as layout failures.
                                    If DataFile(1) = "4.0" Or DataFile(1) = "3.3" Or DataFile(1) = "3.2" Then
                                        Dim newRecord As New CLS_gMaestraInfo
                                        newRecord.Version = GetStringValue(DataFile, 1)
                                        newRecord.TipoComprobante = GetStringValue(DataFile, 2)
                                        newRecord.Folio = GetStringValue(DataFile, 3)
                                        newRecord.Serie = GetStringValue(DataFile, 4)

                                        newRecord.uuid = GetStringValue(DataFile, 5)
                                        newRecord.Origen = GetStringValue(DataFile, 6)
                                        ' ParseDate accepts only the two fixed layouts it lists;
                                        ' any other text throws and aborts the file like a layout
                                        ' error.
                                        newRecord.FechaTimbrado = ParseDate(GetStringValue(DataFile, 7))
                                        newRecord.RazonSocialEmisor = GetStringValue(DataFile, 8)
                                        newRecord.RazonSocialReceptor = GetStringValue(DataFile, 9)
                                        newRecord.RFCEmisor = GetStringValue(DataFile, 10)
                                        newRecord.RFCReceptor = GetStringValue(DataFile, 11)

                                        newRecord.FechaFacturacion = ParseDate(GetStringValue(DataFile, 12))
                                        newRecord.FormaDePago = GetStringValue(DataFile, 13)
                                        newRecord.MetodoDePago = GetStringValue(DataFile, 14)
                                        newRecord.Moneda = GetStringValue(DataFile, 15)
                                        newRecord.TipoDeCambio = GetDecimalValue(DataFile, 16)
                                        newRecord.Subtotal = GetDecimalValue(DataFile, 17)
                                        newRecord.Iva = GetDecimalValue(DataFile, 18)
                                        newRecord.Total = GetDecimalValue(DataFile, 19)
                                        newRecord.Cancelado = GetDecimalValue(DataFile, 20)

                                        newRecord.ClaveNomina = GetStringValue(DataFile, 21)
                                        newRecord.TipoNomina = GetStringValue(DataFile, 22)
                                        newRecord.PeriodicidadPago = GetStringValue(DataFile, 23)

                                        gMaestraLst.Add(newRecord)
                                    End If
                                Else : Throw New Exception("El layout no cuenta con el formato adecuado.")
                                End If
                            End If
                        End While
                        ' The reader must be closed before the move, since an open handle keeps
                        ' the file locked and File.Move would fail.
                        StreamReader.Close()
                        ' Processed files go into a subfolder named "_" plus the current year and
                        ' month as yyyyMM, one per month.
                        ProcessedPath = Path.Combine(ProcessedPath, Format(Now, "_yyyyMM"))
                        If Directory.Exists(ProcessedPath) = False Then
                            Directory.CreateDirectory(ProcessedPath)
                        End If
                        Dim processedFile As String = Path.Combine(ProcessedPath, FileInfo.Name)
                        ' File.Move throws if the target exists, so a same-named file from an
                        ' earlier run this month is deleted and replaced.
                        If (File.Exists(processedFile)) Then
                            File.Delete(processedFile)
                        End If
                        File.Move(FilePathRead, processedFile)
                    End If
                End If
            Catch ex As Exception
                ' The caller receives a new Exception carrying only the message text of the
                ' original.
                Throw New Exception(ex.Message)
            Finally
                ' Runs on success and failure; on success the reader was already closed above and
                ' is closed again here before being released.
                If StreamReader IsNot Nothing Then
                    StreamReader.Close()
                    StreamReader.Dispose()
                    StreamReader = Nothing
                End If
            End Try
        End If
        Return gMaestraLst
    End Function

    ''' <summary>
    ''' Same mapping as ImportTxtFile plus a discount from column 25 and a tax rate from column 26,
    ''' so a usable line needs a 27th element for index 26.
    ''' </summary>
    Public Function ImportTxtFile2(FilePath As String, ProcessedPath As String, ErrorPath As String) As List(Of CLS_gMaestraInfo)
        Dim gMaestraLst As New List(Of CLS_gMaestraInfo)
        If Not String.IsNullOrEmpty(FilePath) Then
            Dim FileInfo As New FileInfo(FilePath)
            Dim FilePathRead As String = FileInfo.FullName
            Dim StreamReader As StreamReader = Nothing

            Try
                If File.Exists(FilePath) Then
                    StreamReader = New StreamReader(FilePathRead, Encoding.Default)
                    If StreamReader IsNot Nothing Then
                        While Not StreamReader.EndOfStream
                            Dim Data As String = StreamReader.ReadLine
                            If Not Data Is Nothing Then
                                Dim DataFile As String() = Data.Split(New String() {"|"}, StringSplitOptions.None)
                                If (DataFile.Length - 2) >= 24 Then
                                    If DataFile(1) = "4.0" Or DataFile(1) = "3.3" Or DataFile(1) = "3.2" Then

                                        Dim newRecord As New CLS_gMaestraInfo
                                        newRecord.Version = GetStringValue(DataFile, 1)
                                        newRecord.TipoComprobante = GetStringValue(DataFile, 2)
                                        newRecord.Folio = GetStringValue(DataFile, 3)
                                        newRecord.Serie = GetStringValue(DataFile, 4)

                                        newRecord.uuid = GetStringValue(DataFile, 5)
                                        newRecord.Origen = GetStringValue(DataFile, 6)
                                        newRecord.FechaTimbrado = ParseDate(GetStringValue(DataFile, 7))
                                        newRecord.RazonSocialEmisor = GetStringValue(DataFile, 8)
                                        newRecord.RazonSocialReceptor = GetStringValue(DataFile, 9)
                                        newRecord.RFCEmisor = GetStringValue(DataFile, 10)
                                        newRecord.RFCReceptor = GetStringValue(DataFile, 11)

                                        newRecord.FechaFacturacion = ParseDate(GetStringValue(DataFile, 12))
                                        newRecord.FormaDePago = GetStringValue(DataFile, 13)
                                        newRecord.MetodoDePago = GetStringValue(DataFile, 14)
                                        newRecord.Moneda = GetStringValue(DataFile, 15)
                                        newRecord.TipoDeCambio = GetDecimalValue(DataFile, 16)
                                        newRecord.Subtotal = GetDecimalValue(DataFile, 17)
                                        newRecord.Iva = GetDecimalValue(DataFile, 18)
                                        newRecord.Total = GetDecimalValue(DataFile, 19)
                                        newRecord.Cancelado = GetDecimalValue(DataFile, 20)

                                        newRecord.ClaveNomina = GetStringValue(DataFile, 21)
                                        newRecord.TipoNomina = GetStringValue(DataFile, 22)
                                        newRecord.PeriodicidadPago = GetStringValue(DataFile, 23)


                                        'nuevos campos 
                                        newRecord.Descuento = GetDecimalValue(DataFile, 25)
                                        ' The rate is stored as text inside Observaciones1; a
                                        ' column value "0.16" becomes "[TasaIVA=0.16]" under a
                                        ' culture with "." as decimal separator, and an empty
                                        ' column becomes "[TasaIVA=0]".
                                        newRecord.Observaciones1 = String.Format("[TasaIVA={0}]", GetDecimalValue(DataFile, 26))
                                        gMaestraLst.Add(newRecord)
                                    End If

                                Else : Throw New Exception("El layout no cuenta con el formato adecuado.")
                                End If

                            End If

                        End While
                        StreamReader.Close()
                        ProcessedPath = Path.Combine(ProcessedPath, Format(Now, "_yyyyMM"))
                        If Directory.Exists(ProcessedPath) = False Then
                            Directory.CreateDirectory(ProcessedPath)
                        End If
                        Dim processedFile As String = Path.Combine(ProcessedPath, FileInfo.Name)
                        If (File.Exists(processedFile)) Then
                            File.Delete(processedFile)
                        End If
                        File.Move(FilePathRead, processedFile)

                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
        Return gMaestraLst
    End Function


    ''' <summary>
    ''' Reads cancellation lines with UUID, cancelled amount, issuer RFC and an optional
    ''' cancellation date; there is no version filter, so every line with enough fields becomes a
    ''' record.
    ''' </summary>
    Public Function ImportTxtFileCancelUUIS(FilePath As String, ProcessedPath As String, ErrorPath As String) As List(Of CLS_gMaestraInfo)
        Dim gMaestraLst As New List(Of CLS_gMaestraInfo)
        If Not String.IsNullOrEmpty(FilePath) Then
            Dim FileInfo As New FileInfo(FilePath)
            Dim FilePathRead As String = FileInfo.FullName
            Dim StreamReader As StreamReader = Nothing
            Try
                If File.Exists(FilePath) Then
                    StreamReader = New StreamReader(FilePathRead, Encoding.Default)
                    If StreamReader IsNot Nothing Then
                        While Not StreamReader.EndOfStream
                            Dim Data As String = StreamReader.ReadLine
                            If Not Data Is Nothing Then
                                Dim HeaderData As String() = Data.Split(New String() {"|"}, StringSplitOptions.None)
                                ' At least six elements are needed so that indexes 1 to 4 exist;
                                ' fewer throws and stops the file.
                                If (HeaderData.Length - 2) >= 4 Then
                                    Dim FileId As String = GetStringValue(HeaderData, 1)
                                    Dim newRecord As New CLS_gMaestraInfo

                                    With newRecord
                                        .uuid = GetStringValue(HeaderData, 1)
                                        .Cancelado = GetDecimalValue(HeaderData, 2)
                                        ' FechaCancelacion is set only when column 4 is non-empty
                                        ' and IsDate accepts it; otherwise the property keeps
                                        ' whatever default the record has.
                                        If Not String.IsNullOrEmpty(GetStringValue(HeaderData, 4)) And IsDate(GetStringValue(HeaderData, 4)) Then
                                            .FechaCancelacion = ParseDate(GetStringValue(HeaderData, 4))
                                        End If
                                        .RFCEmisor = GetStringValue(HeaderData, 3)
                                    End With

                                    Dim RFCEmisor As String
                                    Dim RFCEmisores As String
                                    RFCEmisor = GetStringValue(HeaderData, 3)
                                    RFCEmisores = GetStringValue(HeaderData, 3).ToString
                                    gMaestraLst.Add(newRecord)
                                Else : Throw New Exception("El layout no cuenta con el formato adecuado.")
                                End If
                            End If
                        End While

                        StreamReader.Close()
                        ProcessedPath = Path.Combine(ProcessedPath, Format(Now, "_yyyyMM"))
                        If Directory.Exists(ProcessedPath) = False Then
                            Directory.CreateDirectory(ProcessedPath)
                        End If
                        Dim processedFile As String = Path.Combine(ProcessedPath, FileInfo.Name)
                        If (File.Exists(processedFile)) Then
                            File.Delete(processedFile)
                        End If
                        File.Move(FilePathRead, processedFile)
                    End If
                End If
            Catch ex As Exception
                ' Every failure in this method, not only UUID problems, surfaces with this fixed
                ' prefix in front of the original message.
                Throw New Exception("error de uuid GetStringValue(HeaderData, 1) " + ex.Message)
            End Try
        End If
        Return gMaestraLst
    End Function

    ''' <summary>
    ''' Returns the trimmed text at Position; a null or empty array, or a Position past the end,
    ''' throws with a message prefixed by the DAO-style name below and also written to the console.
    ''' </summary>
    Public Function GetStringValue(ByVal DataArray As String(), ByVal Position As Integer) As String
        Try
            If (DataArray IsNot Nothing AndAlso DataArray.Length > 0) Then
                If (DataArray.Length > Position) Then
                    Dim buffer As String = DataArray(Position).ToString.Trim
                    Return buffer
                Else : Throw New Exception("No puede obtenerse este valor debido a que no tiene la cantidad de datos necesarios separados por |")
                End If
            Else : Throw New Exception("No se cuentan con los datos necesarios para poder obtener el valor.")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_GenericSQLInterfaseDAO.GetStringValue: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value at Position as Decimal; commas are stripped first as thousand separators,
    ''' so "1,234.50" becomes 1234.5.
    ''' </summary>
    Public Function GetDecimalValue(ByVal DataArray As String(), ByVal Position As Integer) As Decimal
        Dim ReturnValue As Decimal
        Try
            If (DataArray IsNot Nothing AndAlso DataArray.Length > 0) Then
                If (DataArray.Length > Position) Then
                    Dim buffer As String = DataArray(Position)
                    If Not String.IsNullOrEmpty(buffer) Then
                        buffer = buffer.Replace(",", "")
                    End If

                    ' Val reads only the leading numeric part of the text, so "12.5abc" yields
                    ' 12.5, and empty text or text without leading digits yields 0 rather than an
                    ' error.
                    If IsNumeric(Val(buffer)) Then
                        ReturnValue = CDec(Val(buffer.ToString.Trim))
                    Else : Throw New Exception(String.Format("El valor especificado en la posición [{0}] no es numérica.", Position))
                    End If
                Else : Throw New Exception("No puede obtenerse este valor debido a que no tiene la cantidad de datos necesarios separados por |")
                End If
            Else : Throw New Exception("No se cuentan con los datos necesarios para poder obtener el valor.")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_GenericSQLInterfaseDAO.GetDecimalValue: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Tries "yyyyMMdd HH:mm:ss" and then "yyyy-MM-dd HH:mm:ss"; the first that matches is returned
    ''' as a DateTime boxed in Object, since the function declares no return type.
    ''' </summary>
    Public Function ParseDate(ByVal value As String)

        ' 2013 - 11 - 09 00: 00: 00
        Dim formats() As String = {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}
        For Each fmt As String In formats
            Try
                ' A Nothing provider uses the current culture; a mismatch, or a Nothing value
                ' failing on Trim, is swallowed and the next format is tried.
                Return DateTime.ParseExact(value.Trim, fmt.Trim, Nothing)
            Catch ex As Exception
            End Try
        Next fmt

        ' Reached only when no format matched.
        Throw New Exception("Ha ocurrido un error al transformar la fecha")
    End Function

    ''' <summary>
    ''' Strict import: needs at least 46 elements, validates and truncates each field, and collects
    ''' per-record errors instead of stopping, writing them to a file afterwards.
    ''' </summary>
    Public Function ImportTxtFileBrinoTix(FilePath As String, ProcessedPath As String, ErrorPath As String) As List(Of CLS_gMaestraInfo)
        Dim gMaestraLst As New List(Of CLS_gMaestraInfo)
        If Not String.IsNullOrEmpty(FilePath) Then
            Dim FileInfo As New FileInfo(FilePath)
            Dim FilePathRead As String = FileInfo.FullName
            Dim StreamReader As StreamReader = Nothing
            Dim ErrorData As String = String.Empty
            Try
                If File.Exists(FilePath) Then
                    StreamReader = New StreamReader(FilePathRead, Encoding.Default)
                    If StreamReader IsNot Nothing Then

                        While Not StreamReader.EndOfStream
                            StrData = StreamReader.ReadLine
                            ' Set before any check so that every validator error raised for this
                            ' line names the line's raw text.
                            msgerror = "Fallo el registro: " & StrData & " " & vbNewLine
                            If Not StrData Is Nothing Then
                                Dim DataFile As String() = StrData.Split(New String() {"|"}, StringSplitOptions.None)
                                ' Indexes up to 44 are read below, so 46 elements is the minimum;
                                ' a shorter line throws with the line text and aborts the file.
                                If (DataFile.Length - 2) >= 44 Then
                                    If DataFile(1) = "4.0" Or DataFile(1) = "3.3" Or DataFile(1) = "3.2" Then
                                        Dim newRecord As New CLS_gMaestraInfo
                                        With newRecord
                                            ' Starts empty so the error log shows a blank UUID
                                            ' when the record fails before the UUID is set or has
                                            ' none.
                                            .uuid = ""

                                            ' UUID is truncated to 50 characters; a blank UUID
                                            ' stays empty here instead of failing as required.
                                            If Not String.IsNullOrEmpty(GetStringValue(DataFile, 5)) Then .uuid = StringRequiredValidation(GetStringValue(DataFile, 5), 50, True, 0, "UUID")

                                            ' Failures inside this block skip only the current
                                            ' record; exceptions from the UUID step above are
                                            ' outside it and abort the file.
                                            Try
                                                If Not String.IsNullOrEmpty(GetStringValue(DataFile, 5)) Then
                                                    Try
                                                        ' A stamp date that does not parse is ignored and
                                                        ' FechaTimbrado keeps its default, but the record is
                                                        ' still accepted.
                                                        .FechaTimbrado = ParseDate(GetStringValue(DataFile, 7))
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf Not String.IsNullOrEmpty(GetStringValue(DataFile, 7)) Then
                                                    ' A record with no UUID but with a stamp date is
                                                    ' rejected and logged.
                                                    Throw New FieldAccessException("Error comprobante sin UUID pero con Fecha de Timbrado, revisar información del archivo")
                                                ElseIf Not String.IsNullOrEmpty(GetStringValue(DataFile, 5)) Then
                                                    Throw New FieldAccessException("Error comprobante Con UUID pero sin Fecha de Timbrado, revisar información del archivo")
                                                End If

                                                ' Each StringRequiredValidation call checks
                                                ' emptiness when required, then cuts the text to the
                                                ' given length, so "Version" longer than 10
                                                ' characters is shortened rather than rejected.
                                                .Version = StringRequiredValidation(GetStringValue(DataFile, 1), CInt(10), True, 0, "Version")
                                                ' Position 2 turns on the allowed-type check,
                                                ' case-insensitive: "Ingreso" passes, "factura" is
                                                ' rejected.
                                                .TipoComprobante = StringRequiredValidation(GetStringValue(DataFile, 2), CInt(40), True, 2, "TipoComprobante")
                                                ' The limit is the untrimmed column length, which is
                                                ' at least the trimmed length, so Folio is never
                                                ' shortened.
                                                .Folio = StringRequiredValidation(GetStringValue(DataFile, 3), DataFile(3).Length, True, 0, "Folio")
                                                .Serie = StringRequiredValidation(GetStringValue(DataFile, 4), CInt(10), False, 0)
                                                .Origen = StringRequiredValidation(GetStringValue(DataFile, 6), CInt(50), True, 0, "Origen")

                                                .RazonSocialEmisor = StringRequiredValidation(GetStringValue(DataFile, 8), CInt(250), True, 0, "RazonSocialEmisor")
                                                .RazonSocialReceptor = StringRequiredValidation(GetStringValue(DataFile, 9), CInt(250), True, 0, "RazonSocialReceptor")

                                                .RFCEmisor = StringRequiredValidation(GetStringValue(DataFile, 10), CInt(13), True, 0, "RFCEmisor")
                                                .RFCReceptor = StringRequiredValidation(GetStringValue(DataFile, 11), CInt(13), True, 0, "RFCReceptor")

                                                ' Unlike the stamp date, a bad invoice date here
                                                ' rejects the record.
                                                .FechaFacturacion = ParseDate(GetStringValue(DataFile, 12))
                                                .FormaDePago = ""

                                                ' FormaDePago is optional: blank stays empty,
                                                ' otherwise it is cut to 50 characters.
                                                If Not String.IsNullOrEmpty(GetStringValue(DataFile, 13)) Then .FormaDePago = StringRequiredValidation(GetStringValue(DataFile, 13), CInt(50), True, 0, "FormaDePago")

                                                .MetodoDePago = StringRequiredValidation(GetStringValue(DataFile, 14), CInt(50), True, 0, "MetodoDePago")
                                                .Moneda = StringRequiredValidation(GetStringValue(DataFile, 15), CInt(30), True, 0, "Moneda")
                                                ' The Decimal from GetDecimalValue is passed as text
                                                ' to IntValidation; an empty column has already
                                                ' become 0 and passes the required check, while a
                                                ' negative value fails the range check.
                                                .TipoDeCambio = IntValidation(GetDecimalValue(DataFile, 16), True, "TipoDeCambio")
                                                .Subtotal = IntValidation(GetDecimalValue(DataFile, 17), True, "SubTotal")
                                                .Iva = IntValidation(GetDecimalValue(DataFile, 18), True, "Iva")
                                                .Total = IntValidation(GetDecimalValue(DataFile, 19), True, "Total")
                                                ' Cancelado is not range-checked, so any numeric
                                                ' value, including negative, is kept.
                                                .Cancelado = GetDecimalValue(DataFile, 20)

                                                ' Optional payroll fields: blank values pass through
                                                ' unchanged, others are cut to 50 characters.
                                                .ClaveNomina = StringRequiredValidation(GetStringValue(DataFile, 21), CInt(50), False)
                                                .TipoNomina = StringRequiredValidation(GetStringValue(DataFile, 22), CInt(50), False)
                                                .PeriodicidadPago = StringRequiredValidation(GetStringValue(DataFile, 23), CInt(50), False)

                                                ' Column 24 is not read; the ten observation fields
                                                ' come from columns 25 to 34.
                                                .Observaciones1 = StringRequiredValidation(GetStringValue(DataFile, 25), CInt(50), False)
                                                .Observaciones2 = StringRequiredValidation(GetStringValue(DataFile, 26), CInt(50), False)
                                                .Observaciones3 = StringRequiredValidation(GetStringValue(DataFile, 27), CInt(50), False)
                                                .Observaciones4 = StringRequiredValidation(GetStringValue(DataFile, 28), CInt(50), False)
                                                .Observaciones5 = StringRequiredValidation(GetStringValue(DataFile, 29), CInt(50), False)
                                                .Observaciones6 = StringRequiredValidation(GetStringValue(DataFile, 30), CInt(50), False)
                                                .Observaciones7 = StringRequiredValidation(GetStringValue(DataFile, 31), CInt(50), False)
                                                .Observaciones8 = StringRequiredValidation(GetStringValue(DataFile, 32), CInt(50), False)
                                                .Observaciones9 = StringRequiredValidation(GetStringValue(DataFile, 33), CInt(50), False)
                                                .Observaciones10 = StringRequiredValidation(GetStringValue(DataFile, 34), CInt(50), False)

                                                ' Extra numeric fields pass raw text; blank is
                                                ' allowed, non-numeric text or a value outside 0 to
                                                ' 999999999999999999.99 rejects the record.
                                                .ExtraNumerico1 = IntValidation(GetStringValue(DataFile, 35), False)
                                                .ExtraNumerico2 = IntValidation(GetStringValue(DataFile, 36), False)
                                                .ExtraNumerico3 = IntValidation(GetStringValue(DataFile, 37), False)
                                                .ExtraNumerico4 = IntValidation(GetStringValue(DataFile, 38), False)
                                                .ExtraNumerico5 = IntValidation(GetStringValue(DataFile, 39), False)
                                                .ExtraNumerico6 = IntValidation(GetStringValue(DataFile, 40), False)
                                                .ExtraNumerico7 = IntValidation(GetStringValue(DataFile, 41), False)
                                                .ExtraNumerico8 = IntValidation(GetStringValue(DataFile, 42), False)
                                                .ExtraNumerico9 = IntValidation(GetStringValue(DataFile, 43), False)
                                                .ExtraNumerico10 = IntValidation(GetStringValue(DataFile, 44), False)

                                            Catch ex As Exception
                                                ' Appends one line per rejected record: its UUID
                                                ' (empty if not reached) and the validator message,
                                                ' which already begins with the failing line.
                                                ErrorData = String.Format("{0}{1}{2}", ErrorData, vbNewLine, .uuid + " " + ex.Message)
                                                ' Skips the Add below, so a rejected record never
                                                ' appears in the returned list.
                                                Continue While
                                            End Try
                                        End With

                                        ' Reached only when every field above validated.
                                        gMaestraLst.Add(newRecord)
                                    End If

                                Else : Throw New Exception(msgerror & "El layout no cuenta con el formato adecuado.")
                                End If

                            End If

                        End While

                        ' The error log is written under Temp in the process's current directory,
                        ' named with the source file name plus day, hour, minute and second
                        ' without separators, so two runs in the same second with the same file
                        ' name share a name.
                        If Not String.IsNullOrEmpty(ErrorData) Then
                            CLS_FileAccess.WriteTextFile(Path.Combine(Environment.CurrentDirectory, "Temp", String.Format("{0}_Error_{1}{2}{3}{4}.txt", FileInfo.Name, Date.Now.Day, Date.Now.Hour, Date.Now.Minute, Date.Now.Second)), ErrorData)
                        End If

                        ' Closed before the move so the file is not locked.
                        StreamReader.Close()

                        ProcessedPath = Path.Combine(ProcessedPath, Format(Now, "_yyyyMM"))

                        If Directory.Exists(ProcessedPath) = False Then Directory.CreateDirectory(ProcessedPath)

                        Dim processedFile As String = Path.Combine(ProcessedPath, FileInfo.Name)

                        If (File.Exists(processedFile)) Then File.Delete(processedFile)

                        File.Move(FilePathRead, processedFile)

                    End If
                End If
            Catch ex As Exception
                ' Layout failures and errors outside the per-record block reach the caller here as
                ' a new Exception with only the message; the file is then not moved.
                Throw New Exception(ex.Message)
            End Try
        End If

        Return gMaestraLst
    End Function

    ''' <summary>
    ''' Returns the input text unchanged when valid, so numbers keep their original formatting;
    ''' blank input passes when not required and throws when required, naming the field.
    ''' </summary>
    Function IntValidation(ByVal value As String, ByVal EsObligatorio As Boolean, Optional name As String = "") As String
        If Not String.IsNullOrWhiteSpace(value) Then
            If Not IsNumeric(value) Then Throw New Exception(msgerror & "Los campos extra numéricos sólo permiten números")
            ' Both bounds are inclusive and compared as Double, so "0" and "999999999999999999.99"
            ' pass and "-0.01" fails.
            If CDbl(value) < 0 Or CDbl(value) > 999999999999999999.99 Then Throw New Exception(msgerror & "Los campos extra numéricos deben estar en el rango de 0 a 999999999999999999.99")
            Return value
        Else
            If EsObligatorio Then
                Throw New Exception(msgerror & "El campo " & name & " no debe estar vacio")
            Else
                Return value
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Object; blank input passes unchanged when not required, otherwise the text is
    ''' checked and truncated to length, which arrives as text and is converted to Int16.
    ''' </summary>
    Function StringRequiredValidation(ByVal value As String, ByVal length As String, ByVal EsObligatorio As Boolean, Optional position As Integer = 0, Optional name As String = "")
        If Not String.IsNullOrWhiteSpace(value) Then
            ' Position 2 is the only value that triggers the voucher-type check; callers pass 0 or
            ' omit it for other fields.
            If position = 2 Then
                Select Case value.ToLower
                    Case "ingreso", "egreso", "traslado", "pago", "nomina"
                    Case Else
                        Throw New Exception(msgerror & "Los tipos de comprobantes permitidos son ingreso,egreso,traslado,pago,nomina")
                End Select
            End If

            ' Truncation, not rejection: over-long text is silently shortened.
            Return StringLenghtValidation(value, length)
        Else
            If EsObligatorio Then
                Throw New Exception(msgerror & "El campo " & name & " no debe estar vacio")
            Else
                Return value
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps the first lenght characters; with a limit of 13, a 15-character value keeps its first
    ''' 13 and a shorter value is returned as is.
    ''' </summary>
    Function StringLenghtValidation(ByVal value As String, ByVal lenght As Int16) As String
        If value.Length > lenght Then Return value.Substring(0, lenght) Else Return value
    End Function

End Class
End Namespace
