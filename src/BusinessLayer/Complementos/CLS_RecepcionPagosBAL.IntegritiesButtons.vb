Imports LORVAVEX.MINETRA.CoreFoundation
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.BUSINESSLAYER
Imports LORVAVEX.PROCNASA.INTEGRATION
Imports LORVAVEX.PROCNASA.ENTITYOBJECTS
Imports LORVAVEX.MINETRA.CFDLib
Imports LORVAVEX.MINETRA.eFacturas
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.Core.Licencia
Imports LORVAVEX.MINETRA.CoreFoundation.eSupervisor.EntityObjects
Imports LORVAVEX.PROCNASA.DATALAYER
Imports System.ServiceModel
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EF.API
Imports GuardataCore.BAL.Modelos.eFinanciera
Imports GuardataCore.DAL.eFinanciera

Namespace BusinessLayer.Complementos
    Partial Public Class CLS_RecepcionPagosBAL

        ' Integradores

        ''' <summary>
        ''' Creates or updates the cancel, stamp, send, update-e-mail and linear-export buttons for
        ''' one integration. Each button is first looked up by integration, program, section and
        ''' prompt. When a match exists, its Id is reused so the save rewrites that record. Running
        ''' this again therefore updates the same records instead of adding copies, as long as the
        ''' prompt values stay the same between runs.
        ''' </summary>
        Public Function AddBotonesVisualesToSubset2(ByVal IntegradorId As Integer) As Boolean
            ' Icon file path; the icon step of each button runs only when this is non-empty and
            ' names a file that exists on disk.
            Dim mButtonName As String = ""
            ' Takes the value returned by each Save call in turn, starting at 0, and is handed to
            ' UploadIconImageFile as its first argument.
            Dim mButtonId As Integer = 0
            ' Reused for every button: a new instance is assigned before each search, so the
            ' fields filled for one button never carry into the next.
            Dim mBotonesInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
            ' A single business object runs every FindBy, Save and icon upload in the method; no
            ' state of its own is read back here.
            Dim mBotonesBL As CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            ' Receives each FindBy result; only its first element's Id is ever copied out, and it
            ' is replaced by the next button's search.
            Dim mLista As List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
            ' An IntegradorId of zero or less writes no button at all.
            If IntegradorId > 0 Then
                ' Created only inside the IntegradorId check, so nothing touches the button store
                ' when that check fails.
                mBotonesBL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                '---Botón 7
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' Each button starts from a new object so the Id found for the previous button
                ' cannot make this save overwrite that record.
                mBotonesInfo.IdConfiguracion = IntegradorId
                ' These three fields, together with IdConfiguracion, are the search key for the
                ' cancel button; nothing else is filled before FindBy.
                With mBotonesInfo
                    ' Enum ToString yields the member name, so the stored program text is
                    ' "Polizas". Renaming the enum member would change the key and make later runs
                    ' miss the records saved earlier.
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    ' Likewise the section is stored as "Integrities". Every button in this class
                    ' uses the same program and section, so the prompt is what tells one button's
                    ' record from another.
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    ' The prompt is the only key field that differs between buttons. Two buttons
                    ' given equal prompt values would find, and then overwrite, the same record.
                    .Prompt = Proc_Cancelar
                End With
                ' The search uses the fields set just above. Only the first match's Id is kept, so
                ' when several records match, the others are left as they are.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                ' A Nothing result and an empty list both leave Id at its default, so Save
                ' receives a record with no Id. Example: first run, FindBy returns an empty list
                ' and a new record is written; later run, FindBy returns one record with Id 12, so
                ' Id becomes 12 and Save rewrites record 12.
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                ' With a list returned, Count is never below zero, so this branch always runs.
                ' Without a match the button is saved with no Id; with a match it carries the
                ' found Id.
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The search fields are set again so the saved record keeps the same key it
                    ' was looked up by.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    ' These values are written on every run, so editing a Description or
                    ' ExeParameters here and running again replaces the stored text on the matched
                    ' record.
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_Cancelar
                        ' Marks the record as a command button, in contrast to other Minetra
                        ' element kinds in CLS_OptionTypeInfo.
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción se cancelará el Pago."
                        ' A bare file name with no folder. Every button in this class points at
                        ' the same executable and differs only in its ExeParameters and prompt.
                        .ExeFullPath = "eFacturas.exe"
                        ' The third word is the command handed to eFacturas.exe, and the words
                        ' after it are what that command receives. Change the command and its
                        ' arguments together.
                        .ExeParameters = "&USR &PASS CANCELARPAGO &NUM_DOC &FECHAALTA"
                        ' Every button in this class uses MinetraNewOptionType as its
                        ' OptionTypeId.
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order places the button among the others of the Polizas program and
                        ' Integrities section. AddBotonesVisualesToSubset writes into the same
                        ' section with orders 1 to 5 and 7.
                        .Order = 6
                        ' ExeRunner pairs with ExeFullPath and ExeParameters above; every button
                        ' in this class uses this process type.
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    ' The icon is uploaded before Save, so a failed upload stops the method before
                    ' this button's record is written.
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        ' Passes the current user's initials from gUsuario along with the path.
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        ' IconPath is set only when the file exists; otherwise it keeps whatever a
                        ' new CLS_ButtonInfo holds, even on an update of an existing record.
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' There is no Try block, so an exception from Save ends the method: buttons
                    ' saved earlier in this call stay written and the later ones are not written.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                Dim prov = My.Application.Info.Title
                '----Boton Timbrar Recepción de Pago
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The stamp button is looked up by its own prompt. A record found for the cancel
                ' button above cannot be matched here unless both prompts hold the same value.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    ' Changing the value behind Proc_TimbrarPago between runs makes the next
                    ' search miss the old record, and a second stamp record is saved alongside it.
                    .Prompt = Proc_TimbrarPago
                End With
                ' The search runs again for each button; results are not cached, so a record added
                ' by another caller between two searches is still seen.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                ' Only mLista(0) is read, so the order in which FindBy returns duplicates decides
                ' which record gets updated.
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The key fields are written again because the object is saved exactly as it
                    ' stands, and they must match the values used in the search.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_TimbrarPago
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción se envia al Correo Electronico."
                        .ExeFullPath = "eFacturas.exe"
                        ' TIMBRARPAGOS takes the same &NUM_DOC and &FECHAALTA pair as the cancel
                        ' command, so both act on one payment identified the same way.
                        .ExeParameters = "&USR &PASS TIMBRARPAGOS &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Shares Order 6 with the cancel and update-e-mail buttons; this method
                        ' does not decide how buttons with equal orders are arranged.
                        .Order = 6
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    ' The same icon rule as the cancel button applies: no file, no upload, and no
                    ' IconPath change.
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The return value replaces mButtonId; it is not compared or checked before
                    ' the next button starts.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '----Boton Enviar
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The send button's search key is made the same way, with Proc_Enviar as the
                ' prompt.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    ' Enviar is the only button of this method placed at Order 5, which
                    ' AddBotonesVisualesToSubset also gives to the delete button.
                    .Prompt = Proc_Enviar
                End With
                ' When no send record exists yet, the object reaches Save with only the fields
                ' filled below and no Id.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The repeated key values must stay identical to those in the search block
                    ' above. If one is changed and the other is not, each run saves a new record
                    ' under the new key while the old one stays.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_Enviar
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción se envia al Correo Electronico."
                        .ExeFullPath = "eFacturas.exe"
                        ' ENVIARPAGOS is given the same &NUM_DOC &FECHAALTA pair as the stamp and
                        ' cancel commands.
                        .ExeParameters = "&USR &PASS ENVIARPAGOS &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 5 here and Order 5 on the delete button in
                        ' AddBotonesVisualesToSubset fall in the same program and section.
                        .Order = 5
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With

                    ' The icon check sits after the With block, so IconPath is the last field set
                    ' before Save.
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The send button's Save happens after the stamp button's, so with both
                    ' present the stamp record is always written first.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '-----Update Email
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The update-e-mail button is keyed by IntegradorId, the Polizas program, the
                ' Integrities section and Proc_UpdateEmail.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_UpdateEmail
                End With
                ' As with the other buttons, a Nothing result leads straight to Save with no Id.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The key fields are set again before the settings, keeping the saved key
                    ' equal to the searched one.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_UpdateEmail
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        ' The description is rewritten on every run, like every other field in
                        ' this block.
                        .Description = "Mediante esta opción se actualiza al Correo Electronico."
                        .ExeFullPath = "eFacturas.exe"
                        ' Unlike every other button in this class, UPDATEEMAIL receives &RFC
                        ' instead of &NUM_DOC and &FECHAALTA.
                        .ExeParameters = "&USR &PASS UPDATEEMAIL &RFC"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 6 again, the third button of this method with that value.
                        .Order = 6
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                        ' This is the only button in the class that sets UpdateAfterExecution. All
                        ' the others leave it at whatever CLS_ButtonInfo gives by default.
                        .UpdateAfterExecution = True
                    End With
                    ' This button has no icon step, so IconPath is never set here, even when an
                    ' icon path is available.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '----Boton Exportar Lineal
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The linear-export button takes the same search-then-save path, with
                ' Proc_ExportLineal as the prompt.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_ExportLineal
                End With
                ' Its search runs after the update-e-mail save, so a failure there means this
                ' search never runs.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The fields are set again on the same object that may now carry the found Id,
                    ' so Save gets the key and the Id together.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_ExportLineal
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        ' The description is the only place in this button that names the export
                        ' target.
                        .Description = "Mediante esta opción se exporta a excel de forma lineal."
                        .ExeFullPath = "eFacturas.exe"
                        ' EXPORTLINEAL receives &FECHAALTA but no &NUM_DOC, so its arguments do
                        ' not name a single payment.
                        .ExeParameters = "&USR &PASS EXPORTLINEAL &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 7 matches the send-to-Guardata button of
                        ' AddBotonesVisualesToSubset, which also sits in the Polizas program and
                        ' Integrities section.
                        .Order = 7
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    ' This button also skips the icon step, and its Save is the last write in the
                    ' method.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
            End If

        End Function

        ' Esta función esta detras del menu de las polizas de pagos del visualizador 
        Public Function AddBotonesVisualesToSubset(ByVal IntegradorId As Integer) As Boolean
            ' Creates or updates the view-payment, view-XML, delete, download-XML, download-PDF
            ' and send-to-Guardata buttons for one integration. It uses the same lookup and save
            ' rule as AddBotonesVisualesToSubset2: a match by integration, program, section and
            ' prompt is updated, otherwise a new record is saved. An IntegradorId of zero or less
            ' writes nothing.
            Dim mButtonName As String = ""
            ' Starts at 0 and is replaced by each Save result in turn; the first icon upload
            ' receives 0.
            Dim mButtonId As Integer = 0
            Dim mBotonesInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim mBotonesBL As CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            Dim mLista As List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
            ' Every button below, from view-payment to send-to-Guardata, is written only inside
            ' this check.
            If IntegradorId > 0 Then
                ' One business object serves all six buttons of this method; nothing in it is
                ' reset between them.
                mBotonesBL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                mLista = mBotonesBL.FindBy(mBotonesInfo)

                '---Botón VerPoliza

                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' As in AddBotonesVisualesToSubset2, a new object per button keeps the previous
                ' button's Id out of this search and save.
                mBotonesInfo.IdConfiguracion = IntegradorId

                ' The view-payment key: the same program and section as every other button here,
                ' with the prompt set below.
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    ' If Proc_VisualizarPago held the same value as another button's prompt, the
                    ' two would resolve to one record and the later save would overwrite the
                    ' earlier.
                    .Prompt = Proc_VisualizarPago
                End With
                ' FindBy is called with only the key fields filled, so settings such as Order or
                ' ExeParameters play no part in finding the record.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                ' A found record's Id is copied onto the new object, which turns the Save below
                ' into a rewrite of that record.
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If

                ' This branch always runs when a list is returned, because Count cannot be
                ' negative.
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' Setting the key fields again keeps the record's key equal to the one it was
                    ' looked up by.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_VisualizarPago
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción usted podrá visualizar el Pago."
                        ' All six buttons of this method run eFacturas.exe, the same executable as
                        ' in AddBotonesVisualesToSubset2.
                        .ExeFullPath = "eFacturas.exe"
                        ' VERPAGO, VERXMLPAGOS, SUPRIMIRPAGO, EXPORTARXMLPAGOS, EXPORTARPDFPAGOS
                        ' and IMPORT2GUARDATA all receive the same &NUM_DOC &FECHAALTA pair after
                        ' the user and password tokens.
                        .ExeParameters = "&USR &PASS VERPAGO &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 1 puts view-payment first among the orders this method assigns: 1,
                        ' 2, 5, 3, 4 and 7 for its six buttons in the order they are written.
                        .Order = 1
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With

                    ' Icon step: it runs only for an existing file, and the upload happens before
                    ' the Save that follows.
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' An exception here leaves the method with view-payment possibly written and
                    ' none of the later buttons.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If

                '---Botón VerXML

                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The view-XML button gets its own key, with the prompt Proc_VerXML.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_VerXML
                End With
                ' A miss here does not depend on whether view-payment was found; each button is
                ' found or created on its own.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    ' Example: with two stored matches whose Ids are 8 and 15, in that order, only
                    ' 8 is copied, and record 15 is left as it is.
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The key values must stay equal to the ones used in the search block above so
                    ' that later runs find this record again.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_VerXML
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción usted podrá visualizar el XML de Pago."
                        .ExeFullPath = "eFacturas.exe"
                        ' VERXMLPAGOS differs from VERPAGO only in the command word; the arguments
                        ' are the same.
                        .ExeParameters = "&USR &PASS VERXMLPAGOS &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 2 puts view-XML right after view-payment.
                        .Order = 2
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The saved result replaces mButtonId before the delete button starts.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If

                '---Botón 7
                mBotonesInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The delete button is keyed by the prompt Proc_SuprimirPago.
                mBotonesInfo.IdConfiguracion = IntegradorId

                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    ' The prompt fixes which stored record this block updates, whatever its
                    ' description says.
                    .Prompt = Proc_SuprimirPago
                End With
                ' The search key does not include Order, so moving a button to another order still
                ' updates the same record.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' IdConfiguracion is set again to the same IntegradorId, keeping the record
                    ' tied to this integration.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_SuprimirPago
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        ' Nothing in this method checks whether the payment is stamped; this
                        ' record only defines the button and its text.
                        .Description = "Mediante esta opción usted podrá suprimir un PAGO que no esté timbrado."
                        .ExeFullPath = "eFacturas.exe"
                        ' SUPRIMIRPAGO gets the same pair of tokens as the view commands above.
                        .ExeParameters = "&USR &PASS SUPRIMIRPAGO &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 5 comes after the download buttons (3 and 4) even though this
                        ' block is written before them.
                        .Order = 5
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With

                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The delete record is saved before the download buttons, so a failure here
                    ' leaves both download records unwritten.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '----Boton Exportar XML
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The download-XML button is keyed by Proc_DescargarXML.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_DescargarXML
                End With
                ' As everywhere in this class, mLista is replaced by this button's own search
                ' result.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    ' The key is set again before the settings so that Save writes the same key
                    ' that FindBy used.
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_DescargarXML
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción usted podrá Descargar el XML del Pago."
                        .ExeFullPath = "eFacturas.exe"
                        ' EXPORTARXMLPAGOS gets &NUM_DOC and &FECHAALTA like the other
                        ' payment-level commands.
                        .ExeParameters = "&USR &PASS EXPORTARXMLPAGOS &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 3 places download-XML after the two view buttons.
                        .Order = 3
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The download-XML save comes before the download-PDF save within the same
                    ' call.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '----Boton Exportar PDF
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The download-PDF button is keyed by Proc_DescargarPDF.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_DescargarPDF
                End With
                ' Only this button's key fields are set at this point, so the search cannot pick
                ' up another button's record unless the prompts match.
                mLista = mBotonesBL.FindBy(mBotonesInfo)
                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    ' The settings below are written on every run, whether the record was found or
                    ' not.
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        .Prompt = Proc_DescargarPDF
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción usted podrá exportar el PDF de las retenciones generadas."
                        .ExeFullPath = "eFacturas.exe"
                        ' EXPORTARPDFPAGOS takes the same argument pair as EXPORTARXMLPAGOS.
                        .ExeParameters = "&USR &PASS EXPORTARPDFPAGOS &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 4 places download-PDF right after download-XML.
                        .Order = 4
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' The download-PDF Save result replaces mButtonId before the Guardata button
                    ' starts.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
                '----Boton Enviar a Guardata
                mBotonesInfo = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                ' The send-to-Guardata button is searched for with Proc_EnviarAGuardata as its
                ' prompt.
                mBotonesInfo.IdConfiguracion = IntegradorId
                With mBotonesInfo
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                    .Prompt = Proc_EnviarAGuardata
                End With
                ' This search uses Proc_EnviarAGuardata, while the Save below stores the literal
                ' text "Enviar a Guardata" as the prompt. A later run finds that record only when
                ' Proc_EnviarAGuardata holds exactly that text.
                mLista = mBotonesBL.FindBy(mBotonesInfo)

                If Not mLista Is Nothing AndAlso mLista.Count > 0 Then
                    ' When a match is found, its Id is kept even though the prompt written below
                    ' comes from the literal text rather than from Proc_EnviarAGuardata.
                    mBotonesInfo.Id = mLista(0).Id
                End If
                If mLista Is Nothing OrElse mLista.Count >= 0 Then
                    mBotonesInfo.IdConfiguracion = IntegradorId
                    With mBotonesInfo
                        .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.Polizas.ToString
                        .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Integrities.ToString
                        ' This is the only button in the class whose stored prompt is a literal
                        ' rather than a Proc_ value; keep it equal to the search value above.
                        .Prompt = "Enviar a Guardata"
                        .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.CommandButton
                        .Description = "Mediante esta opción usted podrá importar pagos a Guardata."
                        .ExeFullPath = "eFacturas.exe"
                        ' IMPORT2GUARDATA gets the same &NUM_DOC &FECHAALTA pair as the view and
                        ' download commands.
                        .ExeParameters = "&USR &PASS IMPORT2GUARDATA &NUM_DOC &FECHAALTA"
                        .OptionTypeId = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eOptionTypeName.MinetraNewOptionType
                        ' Order 7, the last position in this method, also used by the
                        ' linear-export button of AddBotonesVisualesToSubset2.
                        .Order = 7
                        .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeRunner
                    End With
                    If Not String.IsNullOrEmpty(mButtonName) AndAlso File.Exists(mButtonName) Then
                        mBotonesBL.UploadIconImageFile(mButtonId, mButtonName, gUsuario.Iniciales)
                        mBotonesInfo.IconPath = mButtonName
                    End If
                    ' This is the last write in the method; after it, control leaves the
                    ' IntegradorId check and the function ends.
                    mButtonId = mBotonesBL.Save(mBotonesInfo)
                End If
            End If

        End Function

    End Class
End Namespace
