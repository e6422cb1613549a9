/*
 * Carries a company name, an employee name and the employee's number, plus MsgError; every string
 * starts empty and the number at zero.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegParametrosExpediente
    {
        public string NombreEmpresa { get; set; }
        public string NombreEmpleado { get; set; }
        public int NumeroEmpleado { get; set; }
        public string MsgError { get; set; }

        public TRegParametrosExpediente()
        {
            NombreEmpresa = "";
            NombreEmpleado = "";
            NumeroEmpleado = 0;
            MsgError = "";
        }
    }
}
