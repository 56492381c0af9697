Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL
Imports Ionic.Zip
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos

Namespace BusinessLayer.Complementos
Partial Public Class CLS_RecepcionPagosBAL

#Region "Variables Globales"

#End Region

#Region "Configuración de Procesos"

    ''' <summary>
    ''' Builds the process descriptors for the received-payments explorer: view, view XML, download
    ''' XML, download PDF and send to Guardata. If any step throws, the method returns Nothing
    ''' rather than a partial list, so callers must handle both a list and Nothing. The linear
    ''' export has a toolbar button below but no entry here.
    ''' </summary>
    Private Function Conf_ProcesosPagosRecibidos() As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
        Dim Lista As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
        Try
            Dim int As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            int.ProcessName = Proc_VisualizarPago
            int.FullPath = "eFacturas.exe"
            ' The verb in each parameter string (VRECPAG, VXMLRECPAG, EXPXMLRECPAG, EXPPDFRECPAG,
            ' IMP2GDTRECPAG) matches the ExeParameters of the toolbar button with the same prompt.
            ' Keep the two in step when one changes.
            int.Parameters = "&USR &PASS VRECPAG &NUM_DOC"
            int.UpdateAfterExecution = False
            int.Visible = False
            Lista.Add(int)

            int = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            int.ProcessName = Proc_VerXML
            int.FullPath = "eFacturas.exe"
            int.Parameters = "&USR &PASS VXMLRECPAG &NUM_DOC"
            int.UpdateAfterExecution = False
            int.Visible = False
            Lista.Add(int)

            int = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            int.ProcessName = Proc_DescargarXML
            int.FullPath = "eFacturas.exe"
            int.Parameters = "&USR &PASS EXPXMLRECPAG &NUM_DOC"
            int.UpdateAfterExecution = False
            int.Visible = False
            Lista.Add(int)

            int = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            int.ProcessName = Proc_DescargarPDF
            int.FullPath = "eFacturas.exe"
            int.Parameters = "&USR &PASS EXPPDFRECPAG &NUM_DOC"
            int.UpdateAfterExecution = False
            int.Visible = False
            Lista.Add(int)

            int = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            int.ProcessName = Proc_EnviarAGuardata
            int.FullPath = "eFacturas.exe"
            int.Parameters = "&USR &PASS IMP2GDTRECPAG &NUM_DOC"
            ' Of the five entries, only this one sets UpdateAfterExecution to True. The other four
            ' leave it False.
            int.UpdateAfterExecution = True
            int.Visible = False
            Lista.Add(int)

        Catch ex As Exception
            Return Nothing
        End Try
        Return Lista
    End Function

#End Region

#Region "Botones de pagos recibidos"
    ''' <summary>
    ''' Registers or refreshes the six toolbar options of the received-payments explorer for one
    ''' configuration. When IntegradorId is zero or negative, nothing is read or saved. Each option
    ''' is matched on configuration id, program, section and prompt. When a match exists, its Id is
    ''' copied so that Save applies to that row. The Order values are 1, 2, 3, 4, 7 and 8, so 5 and
    ''' 6 are not used by these options.
    ''' </summary>
    Public Function AddBotonesVisualesToSubsetPagosRecibidos(ByVal IntegradorId As Integer) As Boolean
        Dim NewPath As String = "" 'Variable para cargar el icono de la Opcion.
        Dim previousButtonId As Integer = 0
        If IntegradorId > 0 Then
            Dim btnService As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            'Paso 1 obtenemos los botones en la tabla
            'Como los botones es pueden repetir debido a que un usuario pudiera crear la misma opcion varias veces, para esto se presentara el primer elemento que encuentre y posteriormente los cambios que se hagan a estos
            'se veran reflejados en todas las opciones creadas por el usuario Ej. Si el usuario crea varias veces la opcion VISUALIZAR y deciden cambiarle la descripcion o el comando que ejecuta o su orden todas las opciones
            'que hayan sido dadas de alta se veran reflejadas en la configuracion de sus botones. Lo anterior solo aplica a los botones creados de origen el NO para los creador por los usuarios desde el catalogo de opciones por usuario
            '------ASOFIJAR BOTONES A LAS OPCIONES APARTIR DE AQUI-----------
            Dim oButtonInfo1 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim lstButtonInfo1 As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)

            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            'el unico criterio que se tomara de las cuplas que ya esten precargadas en la tabla de botones es el IdConfiguacionGlobal, agrupar por este campo
            oButtonInfo1.IdConfiguracion = IntegradorId
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            ' The probe object is rebuilt for every option, so no Id or other field from a
            ' previous option carries over into the lookup.
            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                ' The prompt is part of the lookup. If the prompt text changes, the lookup no
                ' longer finds the row saved under the old text.
                .Prompt = Proc_VisualizarPago
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = Proc_VisualizarPago
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá visualizar el Pago."
                    .ExeFullPath = "eFacturas.exe"
                    .ExeParameters = "&USR &PASS VRECPAG &NUM_DOC"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    ' Order sets the position of this option among the buttons of the section.
                    ' Keep the values distinct when adding options.
                    .Order = 1
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador

                    ' Verificar la existencia del icono, primero mediante la ruta cargada
                    'or verificando la existencia del icono en una ruta predeterminada
                    NewPath = GetResourceIcon_Path("BtnTimbRet")
                    ' The icon is uploaded and its path stored only when GetResourceIcon_Path
                    ' returns a non-empty path and that file exists on disk. Otherwise the option
                    ' is saved without an icon path.
                    If Not String.IsNullOrEmpty(NewPath) AndAlso System.IO.File.Exists(NewPath) Then
                        ' Llamar procedimiento de carga de archivo Icono
                        btnService.UploadIconImageFile(previousButtonId, NewPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                        ' Cargar la ruta del icono en el objeto
                        oButtonInfo1.IconPath = NewPath
                    End If
                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If
            '---------------------
            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                .Prompt = Proc_VerXML 'Aqui seria a partir del titulo del boton
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = Proc_VerXML
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá visualizar el XML de Pago."
                    .ExeFullPath = "eFacturas.exe"
                    .ExeParameters = "&USR &PASS VXMLRECPAG &NUM_DOC"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    .Order = 2
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador

                    ' Verificar la existencia del icono, primero mediante la ruta cargada
                    'or verificando la existencia del icono en una ruta predeterminada
                    NewPath = GetResourceIcon_Path("BtnVerXML")
                    If Not String.IsNullOrEmpty(NewPath) AndAlso System.IO.File.Exists(NewPath) Then
                        ' Llamar procedimiento de carga de archivo Icono
                        btnService.UploadIconImageFile(previousButtonId, NewPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                        ' Cargar la ruta del icono en el objeto
                        oButtonInfo1.IconPath = NewPath
                    End If
                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If
            '------------------------------

            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                .Prompt = Proc_DescargarXML 'Aqui seria a partir del titulo del boton
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = Proc_DescargarXML
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá Descargar el XML del Pago."
                    .ExeFullPath = "eFacturas.exe"
                    .ExeParameters = "&USR &PASS EXPXMLRECPAG &NUM_DOC"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    .Order = 3
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador

                    ' Verificar la existencia del icono, primero mediante la ruta cargada
                    'or verificando la existencia del icono en una ruta predeterminada
                    NewPath = GetResourceIcon_Path("BtnExpXML")
                    If Not String.IsNullOrEmpty(NewPath) AndAlso System.IO.File.Exists(NewPath) Then
                        ' Llamar procedimiento de carga de archivo Icono
                        btnService.UploadIconImageFile(previousButtonId, NewPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                        ' Cargar la ruta del icono en el objeto
                        oButtonInfo1.IconPath = NewPath
                    End If
                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If
            '------------------------------

            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                .Prompt = Proc_DescargarPDF
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = Proc_DescargarPDF
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá exportar el PDF de las retenciones generadas."
                    .ExeFullPath = "eFacturas.exe"
                    .ExeParameters = "&USR &PASS EXPPDFRECPAG &NUM_DOC"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    .Order = 4
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador

                    ' Verificar la existencia del icono, primero mediante la ruta cargada
                    'or verificando la existencia del icono en una ruta predeterminada
                    NewPath = GetResourceIcon_Path("BtnExpPDF")
                    If Not String.IsNullOrEmpty(NewPath) AndAlso System.IO.File.Exists(NewPath) Then
                        ' Llamar procedimiento de carga de archivo Icono
                        btnService.UploadIconImageFile(previousButtonId, NewPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                        ' Cargar la ruta del icono en el objeto
                        oButtonInfo1.IconPath = NewPath
                    End If
                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If

            '------------------------------

            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                .Prompt = Proc_EnviarAGuardata
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = "Enviar a Guardata"
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá importar pagos a Guardata."
                    .ExeFullPath = "eFacturas.exe"
                    .ExeParameters = "&USR &PASS IMP2GDTRECPAG &NUM_DOC"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    .Order = 7
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador

                    ' Verificar la existencia del icono, primero mediante la ruta cargada
                    'or verificando la existencia del icono en una ruta predeterminada
                    NewPath = GetResourceIcon_Path("BtnImport2Guardata")
                    If Not String.IsNullOrEmpty(NewPath) AndAlso System.IO.File.Exists(NewPath) Then
                        ' Llamar procedimiento de carga de archivo Icono
                        btnService.UploadIconImageFile(previousButtonId, NewPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                        ' Cargar la ruta del icono en el objeto
                        oButtonInfo1.IconPath = NewPath
                    End If
                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If

            '------------------------------

            oButtonInfo1 = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            oButtonInfo1.IdConfiguracion = IntegradorId
            With oButtonInfo1
                .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                .Prompt = Proc_ExportLineal
            End With

            'Existe el botón entonces solo hay que actualizar sus datos
            lstButtonInfo1 = btnService.FindBy(oButtonInfo1)

            If lstButtonInfo1 IsNot Nothing AndAlso lstButtonInfo1.Count > 0 Then
                'Como es un botón de update hay que completar el el objeto
                'Con el Id obtenido para que aplique el Update a la tabla
                oButtonInfo1.Id = lstButtonInfo1(0).Id
            End If

            If lstButtonInfo1 Is Nothing OrElse lstButtonInfo1.Count >= 0 Then
                'En caso de ausencia de botón debemos insertar un nuevo registro
                oButtonInfo1.IdConfiguracion = IntegradorId
                With oButtonInfo1
                    .ProgramName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.ConfiguraTCF.ToString
                    .ProgramSectionName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.RecepcionPagos.ToString
                    .Prompt = Proc_ExportLineal
                    .MinetraOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Minetra_Process
                    .Description = "Mediante esta opción usted podrá exportar linealmente a EXCEL"
                    .ExeFullPath = "eFacturas.exe"
                    ' Unlike the other options, the arguments end in &FECHAALTA rather than
                    ' &NUM_DOC. This block also sets no icon, so IconPath keeps whatever default
                    ' the object has.
                    .ExeParameters = "&USR &PASS EXPORTLINEALRECPAG &FECHAALTA"

                    .OptionTypeId = CLS_ButtonInfo.eMinetraOptionType.MinetraProcess
                    .Order = 8
                    .ProcessType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Explorador


                End With
                'previousButtonId-> Se usa para correr el proceso de insert de la asociación de procesos
                previousButtonId = btnService.Save(oButtonInfo1)
            End If

            Return True
        End If
    End Function
#End Region

#Region "DAO Calls"

    ''' <summary>
    ''' The DAO calls forward directly to _RecepcionPagosDAO with no checks or error handling. The
    ''' DAO instance must be set before any of them is used, or a NullReferenceException results.
    ''' </summary>
    Public Function GetPrepagosXEmitir() As DataTable
        Return _RecepcionPagosDAO.GetPrepagosXEmitir()
    End Function
    ''' <summary>
    ''' Returns whatever count the DAO reports for the deletion of payments tied to this book and
    ''' operation.
    ''' </summary>
    Public Function DeletePagosPagoPrepago(ByVal BookId As Integer, ByVal OperacionId As Integer) As Integer
        Return _RecepcionPagosDAO.DeletePagosPagoPrepago(BookId, OperacionId)
    End Function
    ''' <summary>
    ''' Payments are looked up by the prefactura's book id and operation id, the same pair the
    ''' header fields OperacionBookId and OperacionID hold.
    ''' </summary>
    Public Function GetComplementoByPrepago(ByVal BookId As Integer, ByVal OperacionId As Integer) As List(Of CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByPrepago(BookId, OperacionId)

    End Function

    ''' <summary>
    ''' Stores the book id and the comprobante id on the record identified by ID. The Boolean result
    ''' comes straight from the DAO.
    ''' </summary>
    Public Function UpdateComprobanteBookIdAndComprobanteId(ByVal ID As Integer, ByVal BookId As Integer, ByVal ComprobanteId As Integer) As Boolean
        Return _RecepcionPagosDAO.UpdateComprobanteBookIdAndComprobanteId(ID, BookId, ComprobanteId)
    End Function


#End Region

    ''' <summary>
    ''' The book names are shared and read from the DAO's shared members on every access, so no
    ''' instance is needed. GetBookStructure and GetBookStructure2 use the instance fields _BookName
    ''' and _BookName2 instead.
    ''' </summary>
    Public Shared ReadOnly Property BookName() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName
        End Get
    End Property

    Public Shared ReadOnly Property BookName2() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName2
        End Get
    End Property

    Public Shared ReadOnly Property BookName3() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName3
        End Get
    End Property

    Public Shared ReadOnly Property BookName4() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName4
        End Get
    End Property

    Public Shared ReadOnly Property BookName5() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName5
        End Get
    End Property
    Public Shared ReadOnly Property BookName6() As String
        Get
            Return DataLayer.Complementos.CLS_RecepcionPagosDAO.BookName6
        End Get
    End Property

    ''' <summary>
    ''' The connection string is not kept in this class. Reading or writing it goes straight to the
    ''' DAO, so the DAO must exist first.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _RecepcionPagosDAO.ConnectionString
        End Get
        Set(ByVal value As String)
            _RecepcionPagosDAO.ConnectionString = value
        End Set
    End Property
#Region "Estructuras de libro"

    ''' <summary>
    ''' Builds the metadata of the main complement book from _BookName and _Version, with the fields
    ''' of GetTemplateFieldCollection. The AssemblyName argument goes to CLS_BookStructure, while
    ''' ModuleName comes from My.Resources.AssemblyName, so the two can differ. Any failure is
    ''' rethrown with the method name as a prefix and the original exception kept as inner.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim oBookStructure As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try

            ' Conf Book settings
            Dim oBookInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            oBookInfo.Description = "Complemento RecepcionPagos"
            oBookInfo.IsForModule = True
            ' Name and Description of the template both come from _BookName, so an empty book name
            ' leaves both empty.
            oBookInfo.Name = _BookName
            oBookInfo.ModuleName = My.Resources.AssemblyName
            Dim oTemplate As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template
            oTemplate.Description = _BookName

            oTemplate.Fields = GetTemplateFieldCollection()

            ' The template version is taken from _Version on each call, not fixed when the class
            ' is built.
            oTemplate.Version = _Version


            ' Creación de registro de metadatos del libro
            oBookStructure = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, oBookInfo, "Complemento RecepcionPagos", oTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try

        Return oBookStructure
    End Function

    ''' <summary>
    ''' Defines the four header fields (section 'E') of the main book. The catch rethrows only the
    ''' message, so the original exception type and stack are lost to the caller.
    ''' </summary>
    Private Function GetTemplateFieldCollection() As eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try

            Dim oTemplateFC As New eBOOK.BusinessLayer.CLS_Template_Field_Collection

            Dim oTemplateField As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            oTemplateField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            oTemplateField.Coord_X = 5
            ' The fields are spaced 20 units apart vertically: Y = 20, 40, 60, 80. Version sits at
            ' X = 5 with OperacionID, while the two hidden book-link fields sit at X = 50.
            oTemplateField.Coord_Y = 20
            oTemplateField.Description = "Version"
            oTemplateField.FieldName = "Version"
            oTemplateField.FieldType = "TEXTO"
            oTemplateField.Hide = False
            oTemplateField.Length = 50
            oTemplateField.isMandatory = True
            oTemplateField.Letter = ""
            oTemplateField.Read_Only = True
            oTemplateField.SectionType = "E"c
            ' The tab order is 1 for Version, then 29, 30 and 31 for the hidden link fields, which
            ' leaves room between them for other fields.
            oTemplateField.TabIndex = 1
            oTemplateField.Width = 112
            ' Version is mandatory and read-only, so every record starts as "1.0" and the user
            ' cannot edit it.
            oTemplateField.DefaultValue = "1.0"

            oTemplateField.Documentation = "Version del complemento."
            oTemplateFC.Add(oTemplateField)

            oTemplateField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            oTemplateField.Coord_X = 5
            oTemplateField.Coord_Y = 40
            oTemplateField.Description = "OperacionID"
            ' Hidden and read-only, with no Length and no DefaultValue set, unlike the two fields
            ' that follow.
            oTemplateField.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            oTemplateField.FieldName = "OperacionID"
            oTemplateField.FieldType = "NUMERO"
            oTemplateField.Hide = True
            oTemplateField.isMandatory = False
            oTemplateField.Letter = ""
            oTemplateField.Read_Only = True
            oTemplateField.SectionType = "E"c
            oTemplateField.TabIndex = 29
            oTemplateField.Width = 112

            oTemplateFC.Add(oTemplateField)


            oTemplateField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            oTemplateField.Coord_X = 50
            oTemplateField.Coord_Y = 60
            oTemplateField.Description = "OperacionBookId"
            oTemplateField.Documentation = "Id del book de la prefactura a la que se relaciona este complemento."
            ' OperacionBookId, together with OperacionID or OperacionGenericId, links this
            ' complement to its prefactura. Both link fields are hidden but editable and start at
            ' 0.
            oTemplateField.FieldName = "OperacionBookId"
            oTemplateField.FieldType = "NUMERO"
            oTemplateField.Hide = True
            oTemplateField.Length = 50
            oTemplateField.isMandatory = False
            oTemplateField.Letter = ""
            oTemplateField.Read_Only = False
            oTemplateField.SectionType = "E"c
            oTemplateField.TabIndex = 30
            oTemplateField.Width = 112
            ' The default is the number 0, not the string "0" used by the Version default.
            oTemplateField.DefaultValue = 0
            oTemplateFC.Add(oTemplateField)


            oTemplateField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            oTemplateField.Coord_X = 50
            oTemplateField.Coord_Y = 80
            oTemplateField.Description = "OperacionGenericId"
            oTemplateField.Documentation = "Numero de documento de la prefactura que se relaciona a este complemento."
            oTemplateField.FieldName = "OperacionGenericId"
            oTemplateField.FieldType = "NUMERO"
            oTemplateField.Hide = True
            oTemplateField.Length = 50
            oTemplateField.isMandatory = False
            ' This is the only field here with a non-empty Letter.
            oTemplateField.Letter = "AC"
            oTemplateField.Read_Only = False
            oTemplateField.SectionType = "E"c
            oTemplateField.TabIndex = 31
            oTemplateField.Width = 112
            oTemplateField.DefaultValue = 0
            oTemplateFC.Add(oTemplateField)

            Return oTemplateFC
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same construction as GetBookStructure, but for the second book (_BookName2) with its own
    ''' field collection. Both books share _Version. Failures are rethrown with this method's name
    ''' and the inner exception kept.
    ''' </summary>
    Public Function GetBookStructure2(ByVal AssemblyName As String) As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim oBookStructure As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try

            ' Conf Book settings
            Dim oBookInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            oBookInfo.Description = "Complemento RecepcionPagos Pago"
            oBookInfo.IsForModule = True
            oBookInfo.Name = _BookName2
            oBookInfo.ModuleName = My.Resources.AssemblyName
            Dim oTemplate As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template
            oTemplate.Description = _BookName2
            oTemplate.Fields = GetTemplateFieldCollection2()
            oTemplate.Version = _Version


            ' Creación de registro de metadatos del libro
            oBookStructure = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, oBookInfo, "Complemento RecepcionPagos Pago", oTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure2: {0}", ex.Message), ex)
        End Try

        Return oBookStructure
    End Function

#End Region

End Class
End Namespace
