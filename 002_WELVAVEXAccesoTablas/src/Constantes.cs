namespace WELVAVEX.AccesoTablas.Constantes
{
    // The payroll record files import this namespace; nothing they use is declared in it.
}

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Subject and body templates of a queued email; TRegColaCorreo keeps the numeric value in
    /// Correo_Subject and Correo_Body.
    /// </summary>
    public enum EnumCorreoEstructura
    {
        INFORMAR_SOLICITUD,
        INFORMAR_SOLICITUD_ADJUNTO,
        INFORMAR_SOLICITUD_RRHH,
        INFORMAR_SOLICITUD_RRHH_ADJUNTO,
        INFORMAR_SOLICITUD_JEFE,
        INFORMAR_SOLICITUD_JEFE_ADJUNTO,
        INFORMAR_SOLICITUD_JEFE_EMPLEADO,
        INFORMAR_SOLICITUD_JEFE_EMPLEADO_AP,
        INFORMAR_SOLICITUD_JEFE_EMPLEADO_RE,
        INFORMAR_SOLICITUD_JEFE_JEFE,
        INFORMAR_SOLICITUD_JEFE_JEFE_AP,
        INFORMAR_SOLICITUD_JEFE_JEFE_RE,
        GESTION_ARCHIVO_AUTORIZACION,
        GESTION_ARCHIVO_AUTORIZACION_GENERICO,
        AUTOGESTION_APRUEBA_RECHA,
        AUTOGESTION_APRUEBA,
        AUTOGESTION_RECHAZO
    }

    /// <summary>
    /// Kind of queue entry; its name is what Cola_Tipo holds (CO for an email).
    /// </summary>
    public enum EnumTipoCola
    {
        CO,
        ACCION_AUTOGESTION
    }

    /// <summary>
    /// Content type of an ArchivosStream attachment. Zero is TextoPlano.
    /// </summary>
    public enum ETipoContenido
    {
        TextoPlano = 0,
        HTML = 1,
        XML = 2,
        PDF = 3,
        Imagen = 4
    }

    /// <summary>
    /// Kind of payslip a payroll run gives; zero is the ordinary payroll.
    /// </summary>
    public enum ETipoColilla
    {
        PlanillaOrdinarias,
        AdelantoCesantia,
        Aguinaldo
    }
}
