' Routes clicks on the main window's menus and one toolbar button to the screens for logistics,
' payroll, human resources, time clock and collections. Except for the first, which is bound
' directly to its item, each entry has a Click handler that calls a parameterless Abrir method.
' That method builds the target form and hands it, a string key and the main form (Me) to
' SesionUI. AbrirFormularioConPermiso takes those three arguments, and AbrirFormularioEnPestana
' adds a fourth label string. The class keeps no state of its own here, but many keys and form
' types are shared between entries, so one key can front several screens or labels. Each form
' instance is created before SesionUI is called, so its constructor runs on every click.
Partial Public Class PrincipalForm

    ''' <summary>
    ''' The Handles clause sits on a method with no sender or e parameters, which Visual Basic's
    ''' relaxed delegate conversion allows. This one method is both handler and opener, unlike the
    ''' handler-plus-Abrir pairs used for the remaining entries.
    ''' </summary>
    Private Sub AbrirTalleresExternos() Handles LogisticaTalleresExternosToolStripMenuItem.Click
        ' TalleresExternosForm is constructed before SesionUI receives it, so its constructor runs
        ' on each click, whatever SesionUI then does with the instance.
        SesionUI.AbrirFormularioConPermiso("logTalleresExternos", New TalleresExternosForm, Me)
    End Sub

    Private Sub LogisticaEstatusDeOrdenAlTallerExternoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaEstatusDeOrdenAlTallerExternoToolStripMenuItem.Click
        AbrirEstatusOrdenTaller()
    End Sub
    ''' <summary>
    ''' Kept apart from the click handler so the screen can be opened without event arguments. The
    ''' same split repeats for every later entry.
    ''' </summary>
    Private Sub AbrirEstatusOrdenTaller()
        SesionUI.AbrirFormularioConPermiso("logEstatusOrdenTaller", New EstatusOrdenTallerForm, Me)
    End Sub

    Private Sub LogisticaAltaDeEmbarqueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaAltaDeEmbarqueToolStripMenuItem.Click
        AbrirAltaEmbarque()
    End Sub
    Private Sub AbrirAltaEmbarque()
        ' The three shipment entries each use their own key: "logEmbarqueAlta" here, then
        ' "logEmbarqueConsulta" and "logVencimientos". No label argument is involved.
        SesionUI.AbrirFormularioConPermiso("logEmbarqueAlta", New EmbarqueForm, Me)
    End Sub

    Private Sub LogisticaConsultaDeEmbarquesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaConsultaDeEmbarquesToolStripMenuItem.Click
        AbrirConsultaEmbarques()
    End Sub
    Private Sub AbrirConsultaEmbarques()
        SesionUI.AbrirFormularioConPermiso("logEmbarqueConsulta", New ConsultaEmbarquesForm, Me)
    End Sub

    Private Sub LogisticaConsultaDeVencimientosDeEmbarquesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaConsultaDeVencimientosDeEmbarquesToolStripMenuItem.Click
        AbrirVencimientosEmbarques()
    End Sub
    Private Sub AbrirVencimientosEmbarques()
        ' The menu item is named for shipment due dates; it opens VencimientosLogisticaForm under
        ' "logVencimientos".
        SesionUI.AbrirFormularioConPermiso("logVencimientos", New VencimientosLogisticaForm, Me)
    End Sub


    Private Sub LogisticaCartaPorteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaCartaPorteToolStripMenuItem.Click
        AbrirCartaPorte()
    End Sub
    Private Sub AbrirCartaPorte()
        ' The three carta porte entries share the key "logCartaPorte" and the CartaPorteForm type.
        ' Only the constructor string differs: "" here, then "armar" and "catalogos" in the next
        ' two. A single key therefore covers all three menu items.
        SesionUI.AbrirFormularioConPermiso("logCartaPorte", New CartaPorteForm(""), Me)
    End Sub

    Private Sub LogisticaCartaPorteArmarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaCartaPorteArmarToolStripMenuItem.Click
        AbrirCartaPorteArmar()
    End Sub
    Private Sub AbrirCartaPorteArmar()
        ' Same key and form type as AbrirCartaPorte. The "armar" argument is the only difference
        ' from that entry.
        SesionUI.AbrirFormularioConPermiso("logCartaPorte", New CartaPorteForm("armar"), Me)
    End Sub


    Private Sub LogisticaCartaPorteVehiculosOperadoresYOrigenesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogisticaCartaPorteVehiculosOperadoresYOrigenesToolStripMenuItem.Click
        AbrirCartaPorteCatalogos()
    End Sub
    Private Sub AbrirCartaPorteCatalogos()
        ' Third entry on "logCartaPorte", reached from the vehicles, operators and origins item.
        ' It passes "catalogos" to the constructor.
        SesionUI.AbrirFormularioConPermiso("logCartaPorte", New CartaPorteForm("catalogos"), Me)
    End Sub

    Private Sub NominaEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaEmpleadosToolStripMenuItem.Click
        AbrirEmpleadosNomina()
    End Sub
    Private Sub AbrirEmpleadosNomina()
        ' Passes the literal False as the only constructor argument. The key "nomEmpleados" is
        ' distinct from the "nomCatalogos" key that the nearby catalog entries share.
        SesionUI.AbrirFormularioConPermiso("nomEmpleados", New EmpleadosNominaForm(False), Me)
    End Sub

    Private Sub NominaJefesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaJefesToolStripMenuItem.Click
        AbrirJefesNomina()
    End Sub
    Private Sub AbrirJefesNomina()
        ' The first label-based call. "nomCatalogos" with CatalogosNominaForm("") is also used for
        ' Puestos, Variables, Periodos, Tipos de contrato and Dias festivos, so those six entries
        ' differ only in the fourth string.
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Jefes")
    End Sub
    Private Sub NominaPuestosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPuestosToolStripMenuItem.Click
        AbrirPuestosNomina()
    End Sub
    Private Sub AbrirPuestosNomina()
        ' Same key, form type and constructor argument as AbrirJefesNomina. Only the "Puestos"
        ' label separates the two.
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Puestos")
    End Sub

    Private Sub NominaConceptosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaConceptosToolStripMenuItem.Click
        AbrirConceptosNomina()
    End Sub
    Private Sub AbrirConceptosNomina()
        ' Conceptos and Reglas share "nomConceptos" and ConceptosNominaForm. The label string is
        ' the only thing that tells the two menu entries apart.
        SesionUI.AbrirFormularioEnPestana("nomConceptos", New ConceptosNominaForm, Me, "Conceptos")
    End Sub
    Private Sub NominaReglasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaReglasToolStripMenuItem.Click
        AbrirReglasNomina()
    End Sub
    Private Sub AbrirReglasNomina()
        SesionUI.AbrirFormularioEnPestana("nomConceptos", New ConceptosNominaForm, Me, "Reglas")
    End Sub

    ''' <summary>
    ''' The item's name lacks the Nomina prefix of its neighbours. It still targets the
    ''' "nomCatalogos" key with the label "Variables".
    ''' </summary>
    Private Sub MisVariablesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MisVariablesToolStripMenuItem.Click
        AbrirVariablesNomina()
    End Sub
    Private Sub AbrirVariablesNomina()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Variables")
    End Sub

    Private Sub NominaPrestamosAEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPrestamosAEmpleadosToolStripMenuItem.Click
        AbrirPrestamosEmpleados()
    End Sub
    Private Sub AbrirPrestamosEmpleados()
        ' Loans open under "nomPrestamos". The next entry, bound to
        ' PrestamosDeSueldoToolStripMenuItem1, opens AdelantosEmpleadosForm under "nomAdelantos"
        ' instead, despite its name.
        SesionUI.AbrirFormularioConPermiso("nomPrestamos", New PrestamosEmpleadosForm, Me)
    End Sub

    Private Sub PrestamosDeSueldoToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles PrestamosDeSueldoToolStripMenuItem1.Click
        AbrirAdelantosEmpleados()
    End Sub
    Private Sub AbrirAdelantosEmpleados()
        SesionUI.AbrirFormularioConPermiso("nomAdelantos", New AdelantosEmpleadosForm, Me)
    End Sub

    Private Sub PermisosVacacionesPendientesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PermisosVacacionesPendientesToolStripMenuItem.Click
        AbrirVacacionesPendientes()
    End Sub
    Private Sub AbrirVacacionesPendientes()
        ' Vacaciones and Permisos share "nomVacacionesPermisos" and VacacionesPermisosForm. The
        ' pending-vacations item requests "Vacaciones", and the permissions-history item below
        ' requests "Permisos".
        SesionUI.AbrirFormularioEnPestana("nomVacacionesPermisos", New VacacionesPermisosForm, Me, "Vacaciones")
    End Sub
    Private Sub NominaHistorialDePermisosEnNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaHistorialDePermisosEnNominaToolStripMenuItem.Click
        AbrirHistorialPermisos()
    End Sub
    Private Sub AbrirHistorialPermisos()
        SesionUI.AbrirFormularioEnPestana("nomVacacionesPermisos", New VacacionesPermisosForm, Me, "Permisos")
    End Sub

    Private Sub NominaPrenominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPrenominaToolStripMenuItem.Click
        AbrirPrenomina()
    End Sub
    Private Sub AbrirPrenomina()
        ' The pre-payroll screen has its own key, "nomPrenomina", and is opened without a label.
        SesionUI.AbrirFormularioConPermiso("nomPrenomina", New PrenominaForm, Me)
    End Sub

    Private Sub NominaTimbradoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTimbradoToolStripMenuItem.Click
        AbrirTimbradoNomina()
    End Sub
    Private Sub AbrirTimbradoNomina()
        ' NominaTimbradoToolStripMenuItem opens RecibosNominaForm under "nomRecibos" with the
        ' literal 0 as its argument. The numbered fiscal pages further down use the separate key
        ' "nomFiscal".
        SesionUI.AbrirFormularioConPermiso("nomRecibos", New RecibosNominaForm(0), Me)
    End Sub

    Private Sub NominaFaltantesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaFaltantesToolStripMenuItem.Click
        AbrirFaltantesCaja()
    End Sub
    Private Sub AbrirFaltantesCaja()
        ' NominaFaltantesToolStripMenuItem leads to FaltantesCajaForm under "nomFaltantesCaja".
        SesionUI.AbrirFormularioConPermiso("nomFaltantesCaja", New FaltantesCajaForm, Me)
    End Sub

    Private Sub NominaEmpleadosGeneralToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaEmpleadosGeneralToolStripMenuItem.Click
        AbrirReporteEmpleadosGeneral()
    End Sub
    Private Sub AbrirReporteEmpleadosGeneral()
        ' Many entries target "nomReportes" with a new ReportesNominaForm, differing only in the
        ' label. Here it is "Empleados general", and below come "Prestamos por empleado",
        ' "Adelantos", "Bonos y deducciones", "Nomina pagada", "Lo que deben" and "Plantilla". The
        ' time-clock section adds "Asistencia por empleado", "Asistencia por sucursal",
        ' "Aperturas" and "Checadas por checador" on the same key.
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Empleados general")
    End Sub

    Private Sub NominaPrestamosPorEmpleadoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPrestamosPorEmpleadoToolStripMenuItem.Click
        AbrirReportePrestamosPorEmpleado()
    End Sub
    Private Sub AbrirReportePrestamosPorEmpleado()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Prestamos por empleado")
    End Sub

    Private Sub NominaAdelantosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaAdelantosToolStripMenuItem.Click
        AbrirReporteAdelantos()
    End Sub
    Private Sub AbrirReporteAdelantos()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Adelantos")
    End Sub

    Private Sub NominaBonosYDeduccionesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaBonosYDeduccionesToolStripMenuItem.Click
        AbrirReporteBonosYDeducciones()
    End Sub
    Private Sub AbrirReporteBonosYDeducciones()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Bonos y deducciones")
    End Sub

    Private Sub NominaPagadaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPagadaToolStripMenuItem.Click
        AbrirReporteNominaPagada()
    End Sub
    Private Sub AbrirReporteNominaPagada()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Nomina pagada")
    End Sub

    Private Sub NominaLoQueDebenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaLoQueDebenToolStripMenuItem.Click
        AbrirReporteLoQueDeben()
    End Sub
    Private Sub AbrirReporteLoQueDeben()
        ' "Lo que deben" is one more label on the shared "nomReportes" key. Adding a report entry
        ' here means a new label string on the same key and form type.
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Lo que deben")
    End Sub

    Private Sub NominaPlantillaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPlantillaToolStripMenuItem.Click
        AbrirReportePlantilla()
    End Sub
    Private Sub AbrirReportePlantilla()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Plantilla")
    End Sub

    Private Sub NominaEmisorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaEmisorToolStripMenuItem.Click
        AbrirNominaFiscalEmisor()
    End Sub
    Private Sub AbrirNominaFiscalEmisor()
        ' The "nomFiscal" labels carry a numeric prefix, "1. Emisor" through "5. Tablas". The
        ' prefix is part of each literal rather than a separate argument, so an edit has to keep
        ' the whole string.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "1. Emisor")
    End Sub

    Private Sub NominaEmpleadosToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles NominaEmpleadosToolStripMenuItem1.Click
        AbrirNominaFiscalEmpleados()
    End Sub
    Private Sub AbrirNominaFiscalEmpleados()
        ' AbrirNominaFiscalEmpleados and AbrirNominaFiscalEmpleadosEnTimbrado pass identical
        ' arguments. Two items, NominaEmpleadosToolStripMenuItem1 and NominaEmpleadosEnTimbrado,
        ' therefore make the same request, and a change to one usually needs copying to the other.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "2. Empleados")
    End Sub

    Private Sub NominaEmpleadosEnTimbrado_Click(sender As Object, e As EventArgs) Handles NominaEmpleadosEnTimbrado.Click
        AbrirNominaFiscalEmpleadosEnTimbrado()
    End Sub
    Private Sub AbrirNominaFiscalEmpleadosEnTimbrado()
        ' Same arguments as AbrirNominaFiscalEmpleados, kept as its own method for the
        ' NominaEmpleadosEnTimbrado item.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "2. Empleados")
    End Sub

    Private Sub NominaMapeoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaMapeoToolStripMenuItem.Click
        AbrirNominaFiscalMapeo()
    End Sub
    Private Sub AbrirNominaFiscalMapeo()
        ' "3. Mapeo" is reached from one menu item only, unlike pages 2 and 4, which each have two
        ' entry points.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "3. Mapeo")
    End Sub

    Private Sub NominaTimbrarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTimbrarToolStripMenuItem.Click
        AbrirNominaFiscalTimbrar()
    End Sub
    Private Sub AbrirNominaFiscalTimbrar()
        ' "4. Timbrar" is requested from both NominaTimbrarToolStripMenuItem and
        ' NominaTimbrarEnTimbrado with identical arguments, the same pattern as page 2.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "4. Timbrar")
    End Sub

    Private Sub NominaTimbrarEnTimbrado_Click(sender As Object, e As EventArgs) Handles NominaTimbrarEnTimbrado.Click
        AbrirNominaFiscalTimbrarEnTimbrado()
    End Sub
    Private Sub AbrirNominaFiscalTimbrarEnTimbrado()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "4. Timbrar")
    End Sub

    Private Sub NominaTablasDeISRRetenidoYSubsidioAlEmpleoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTablasDeISRRetenidoYSubsidioAlEmpleoToolStripMenuItem.Click
        AbrirNominaFiscalTablas()
    End Sub
    Private Sub AbrirNominaFiscalTablas()
        ' The last numbered fiscal page, "5. Tablas", reached from the ISR retention and
        ' employment subsidy tables item.
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "5. Tablas")
    End Sub

    Private Sub NominaPeriodosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPeriodosToolStripMenuItem.Click
        AbrirPeriodosNomina()
    End Sub
    Private Sub AbrirPeriodosNomina()
        ' Periodos, Tipos de contrato and Dias festivos return to the "nomCatalogos" key,
        ' CatalogosNominaForm("") and label-based opening used for Jefes and Puestos above.
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Periodos")
    End Sub
    Private Sub NominaTiposDeContratosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTiposDeContratosToolStripMenuItem.Click
        AbrirTiposDeContrato()
    End Sub
    Private Sub AbrirTiposDeContrato()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Tipos de contrato")
    End Sub

    Private Sub NominaDiasFestivosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaDiasFestivosToolStripMenuItem.Click
        AbrirDiasFestivos()
    End Sub
    Private Sub AbrirDiasFestivos()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm(""), Me, "Dias festivos")
    End Sub

    Private Sub ConfiguracionNominaPorSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConfiguracionNominaPorSucursalToolStripMenuItem.Click
        AbrirConfigNominaSucursal()
    End Sub
    Private Sub AbrirConfigNominaSucursal()
        ' Per-branch payroll configuration uses its own key, "nomConfigSucursal", with no label
        ' argument.
        SesionUI.AbrirFormularioConPermiso("nomConfigSucursal", New ConfigNominaSucursalForm, Me)
    End Sub

    Private Sub RHExpedienteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RHExpedienteToolStripMenuItem.Click
        AbrirRhExpediente()
    End Sub
    Private Sub AbrirRhExpediente()
        ' Every entry from here through AbrirRhTurnos uses AbrirFormularioConPermiso, a distinct
        ' rh-prefixed key and its own form type, with no label string.
        SesionUI.AbrirFormularioConPermiso("rhExpediente", New RhExpedienteForm, Me)
    End Sub

    Private Sub NominaMinutasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaMinutasToolStripMenuItem.Click
        AbrirRhMinutas()
    End Sub
    Private Sub AbrirRhMinutas()
        ' The Nomina-prefixed item names in this part do not match their targets.
        ' NominaMinutasToolStripMenuItem opens RhMinutasForm under "rhMinutas", not under a nom
        ' key.
        SesionUI.AbrirFormularioConPermiso("rhMinutas", New RhMinutasForm, Me)
    End Sub

    Private Sub NominaPuestosAVacante2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPuestosAVacante2ToolStripMenuItem.Click
        AbrirRhVacantes()
    End Sub
    Private Sub AbrirRhVacantes()
        ' NominaPuestosAVacante2ToolStripMenuItem opens RhVacantesForm under "rhVacantes". It has
        ' no link to the "Puestos" label of "nomCatalogos".
        SesionUI.AbrirFormularioConPermiso("rhVacantes", New RhVacantesForm, Me)
    End Sub

    Private Sub NominaEntrevistaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaEntrevistaToolStripMenuItem.Click
        AbrirRhEntrevista()
    End Sub
    Private Sub AbrirRhEntrevista()
        SesionUI.AbrirFormularioConPermiso("rhEntrevista", New RhEntrevistaForm, Me)
    End Sub

    Private Sub NominaEntrevistadoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaEntrevistadoresToolStripMenuItem.Click
        AbrirRhEntrevistadores()
    End Sub
    Private Sub AbrirRhEntrevistadores()
        SesionUI.AbrirFormularioConPermiso("rhEntrevistadores", New RhEntrevistadoresForm, Me)
    End Sub

    Private Sub DocumentosPorVencerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DocumentosPorVencerToolStripMenuItem.Click
        AbrirRhDocumentosPorVencer()
    End Sub
    Private Sub AbrirRhDocumentosPorVencer()
        SesionUI.AbrirFormularioConPermiso("rhDocumentosPorVencer", New RhDocumentosPorVencerForm, Me)
    End Sub

    Private Sub NominaTiposDeJornadaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTiposDeJornadaToolStripMenuItem.Click
        AbrirRhJornadas()
    End Sub
    Private Sub AbrirRhJornadas()
        ' NominaTiposDeJornadaToolStripMenuItem opens RhJornadasForm under "rhJornadas".
        SesionUI.AbrirFormularioConPermiso("rhJornadas", New RhJornadasForm, Me)
    End Sub

    Private Sub NominaPermisosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaPermisosToolStripMenuItem.Click
        AbrirRhAutorizaciones()
    End Sub
    Private Sub AbrirRhAutorizaciones()
        ' NominaPermisosToolStripMenuItem leads to RhAutorizacionesForm under "rhAutorizaciones".
        ' That is separate from the "Permisos" label of "nomVacacionesPermisos" requested by
        ' AbrirHistorialPermisos.
        SesionUI.AbrirFormularioConPermiso("rhAutorizaciones", New RhAutorizacionesForm, Me)
    End Sub

    Private Sub NominaVacacionesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaVacacionesToolStripMenuItem.Click
        AbrirRhVacacionesLey()
    End Sub
    Private Sub AbrirRhVacacionesLey()
        ' NominaVacacionesToolStripMenuItem opens RhVacacionesLeyForm under "rhVacacionesLey".
        ' That is separate from the "Vacaciones" label that AbrirVacacionesPendientes requests.
        SesionUI.AbrirFormularioConPermiso("rhVacacionesLey", New RhVacacionesLeyForm, Me)
    End Sub

    Private Sub RecontratarEmpleadoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RecontratarEmpleadoToolStripMenuItem.Click
        AbrirRhHistorialLaboral()
    End Sub
    Private Sub AbrirRhHistorialLaboral()
        ' RecontratarEmpleadoToolStripMenuItem opens RhHistorialLaboralForm under
        ' "rhHistorialLaboral".
        SesionUI.AbrirFormularioConPermiso("rhHistorialLaboral", New RhHistorialLaboralForm, Me)
    End Sub

    Private Sub NominaCreditosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaCreditosToolStripMenuItem.Click
        AbrirRhCreditos()
    End Sub
    Private Sub AbrirRhCreditos()
        SesionUI.AbrirFormularioConPermiso("rhCreditos", New RhCreditosForm, Me)
    End Sub

    Private Sub NominaTiposDeIncidenciaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaTiposDeIncidenciaToolStripMenuItem.Click
        AbrirRhTiposIncidencia()
    End Sub
    Private Sub AbrirRhTiposIncidencia()
        SesionUI.AbrirFormularioConPermiso("rhTiposIncidencia", New RhTiposIncidenciaForm, Me)
    End Sub

    Private Sub NominaDocumentosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaDocumentosToolStripMenuItem.Click
        AbrirRhDocumentoTipos()
    End Sub
    Private Sub AbrirRhDocumentoTipos()
        ' NominaDocumentosToolStripMenuItem targets document types ("rhDocumentoTipos").
        ' AbrirRhDocumentosPorVencer above uses the different key "rhDocumentosPorVencer".
        SesionUI.AbrirFormularioConPermiso("rhDocumentoTipos", New RhDocumentoTiposForm, Me)
    End Sub


    Private Sub NominaRequisitosDePuestoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaRequisitosDePuestoToolStripMenuItem.Click
        AbrirRhRequisitosPuesto()
    End Sub
    Private Sub AbrirRhRequisitosPuesto()
        SesionUI.AbrirFormularioConPermiso("rhRequisitosPuesto", New RhRequisitosPuestoForm, Me)
    End Sub

    Private Sub NominaBancoDePreguntasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NominaBancoDePreguntasToolStripMenuItem.Click
        AbrirRhBancoPreguntas()
    End Sub
    Private Sub AbrirRhBancoPreguntas()
        SesionUI.AbrirFormularioConPermiso("rhBancoPreguntas", New RhBancoPreguntasForm, Me)
    End Sub

    Private Sub AsignacionDeTurnosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AsignacionDeTurnosToolStripMenuItem.Click
        AbrirRhTurnos()
    End Sub
    Private Sub AbrirRhTurnos()
        ' AsignacionDeTurnosToolStripMenuItem opens RhTurnosForm under "rhTurnos", the last of the
        ' rh-keyed entries.
        SesionUI.AbrirFormularioConPermiso("rhTurnos", New RhTurnosForm, Me)
    End Sub

    Private Sub RelojChecadorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RelojChecadorToolStripMenuItem.Click
        AbrirRelojes()
    End Sub
    Private Sub AbrirRelojes()
        ' The time-clock section mostly uses chk-prefixed keys. Its attendance, openings and
        ' per-checker payroll reports go through "nomReportes" instead, so they share their key
        ' with the payroll reports above.
        SesionUI.AbrirFormularioConPermiso("chkRelojes", New RelojesForm, Me)
    End Sub

    Private Sub DescargarReporteDeChecadasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DescargarReporteDeChecadasToolStripMenuItem.Click
        AbrirDescargarChecadas()
    End Sub
    Private Sub AbrirDescargarChecadas()
        SesionUI.AbrirFormularioConPermiso("chkDescargar", New DescargarChecadasForm, Me)
    End Sub

    Private Sub ReporteDeChecadasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteDeChecadasToolStripMenuItem.Click
        AbrirReporteAsistenciaPorEmpleado()
    End Sub
    Private Sub AbrirReporteAsistenciaPorEmpleado()
        ' ReporteDeChecadasToolStripMenuItem opens the "Asistencia por empleado" label of
        ' ReportesNominaForm under "nomReportes", not a chk key.
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Asistencia por empleado")
    End Sub

    Private Sub ReporteDeChecadasPorSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteDeChecadasPorSucursalToolStripMenuItem.Click
        AbrirReporteAsistenciaPorSucursal()
    End Sub
    Private Sub AbrirReporteAsistenciaPorSucursal()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Asistencia por sucursal")
    End Sub

    Private Sub ChecadasDeUnEmpleadoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChecadasDeUnEmpleadoToolStripMenuItem.Click
        AbrirChecadasEmpleado()
    End Sub
    Private Sub AbrirChecadasEmpleado()
        ' "chkConsulta" is used three times: here with ChecadasEmpleadoForm, in
        ' AbrirAperturasDeSucursal with ConsultaChecadasForm plus a label, and in
        ' AbrirLocalizarChecada with ConsultaChecadasForm and no label. One key therefore fronts
        ' two form types and both call styles.
        SesionUI.AbrirFormularioConPermiso("chkConsulta", New ChecadasEmpleadoForm, Me)
    End Sub

    Private Sub ChecadasPorChecadorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChecadasPorChecadorToolStripMenuItem.Click
        AbrirReporteChecadasPorChecador()
    End Sub
    Private Sub AbrirReporteChecadasPorChecador()
        ' "chkReports" here means "chkReportes" with ReportesChecadoresForm, which serves "Por
        ' checador", "Checaron en otra sucursal" and "Falta por homologar".
        ' AbrirReporteNominaChecadasPorChecador asks for a similarly named "Checadas por checador"
        ' label on the payroll reports form instead.
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm, Me, "Por checador")
    End Sub

    Private Sub AperturasDeSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AperturasDeSucursalToolStripMenuItem.Click
        AbrirAperturasDeSucursal()
    End Sub
    Private Sub AbrirAperturasDeSucursal()
        ' The only label-based call on "chkConsulta". AbrirLocalizarChecada opens the same form
        ' type without a label, through AbrirFormularioConPermiso.
        SesionUI.AbrirFormularioEnPestana("chkConsulta", New ConsultaChecadasForm, Me, "Apertura de sucursal")
    End Sub

    Private Sub AperturasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AperturasToolStripMenuItem.Click
        AbrirReporteAperturas()
    End Sub
    Private Sub AbrirReporteAperturas()
        ' AperturasToolStripMenuItem requests the "Aperturas" label of the payroll reports. That
        ' is distinct from AbrirAperturasDeSucursal above, which targets ConsultaChecadasForm.
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Aperturas")
    End Sub

    Private Sub NominaChecadasPorChecadorToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles NominaChecadasPorChecadorToolStripMenuItem1.Click
        AbrirReporteNominaChecadasPorChecador()
    End Sub
    Private Sub AbrirReporteNominaChecadasPorChecador()
        ' Named much like the "Por checador" chk report but sent to ReportesNominaForm under
        ' "nomReportes" with the label "Checadas por checador".
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm, Me, "Checadas por checador")
    End Sub
    Private Sub ChecaronEnOtraSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChecaronEnOtraSucursalToolStripMenuItem.Click
        AbrirChecaronEnOtraSucursal()
    End Sub
    Private Sub AbrirChecaronEnOtraSucursal()
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm, Me, "Checaron en otra sucursal")
    End Sub

    Private Sub FaltaPorHomologarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FaltaPorHomologarToolStripMenuItem.Click
        AbrirFaltaPorHomologar()
    End Sub
    Private Sub AbrirFaltaPorHomologar()
        ' "Falta por homologar" is a label on ReportesChecadoresForm. The next entry opens
        ' HomologarEmpleadosForm under its own key, "chkHomologar".
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm, Me, "Falta por homologar")
    End Sub

    Private Sub HomologarFaltasDeChecadasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HomologarFaltasDeChecadasToolStripMenuItem.Click
        AbrirHomologarFaltas()
    End Sub
    Private Sub AbrirHomologarFaltas()
        SesionUI.AbrirFormularioConPermiso("chkHomologar", New HomologarEmpleadosForm, Me)
    End Sub

    Private Sub LocalizarSiUnEmpleadoTieneChecadaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LocalizarSiUnEmpleadoTieneChecadaToolStripMenuItem.Click
        AbrirLocalizarChecada()
    End Sub
    Private Sub AbrirLocalizarChecada()
        ' Same form type as AbrirAperturasDeSucursal, but called through AbrirFormularioConPermiso
        ' with no label.
        SesionUI.AbrirFormularioConPermiso("chkConsulta", New ConsultaChecadasForm, Me)
    End Sub

    ''' <summary>
    ''' The only handler here bound to a ToolStripButton-named control rather than a MenuItem-named
    ''' one.
    ''' </summary>
    Private Sub ToolStripButton39_Click(sender As Object, e As EventArgs) Handles ToolStripButton39.Click
        AbrirConceptosCobranza()
    End Sub
    Private Sub AbrirConceptosCobranza()
        ' Unlike the other entries, the form comes from NuevoCatalogoConceptosCobranza() instead
        ' of a New expression. Its result goes to SesionUI as-is, and the factory runs on each
        ' click.
        SesionUI.AbrirFormularioConPermiso("cxcConceptos", NuevoCatalogoConceptosCobranza(), Me)
    End Sub

    Private Sub CobranzaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CobranzaToolStripMenuItem.Click
        AbrirCobranza()
    End Sub
    Private Sub AbrirCobranza()
        ' The last entry: CobranzaForm under "cxcCobranza", constructed directly like most entries
        ' above.
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New CobranzaForm, Me)
    End Sub

End Class
