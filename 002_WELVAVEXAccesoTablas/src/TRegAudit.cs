/*
 * Holds one field-level change entry: the table, key field and key value, field name, old and new
 * values as text, when and by whom the change was made, and an EsProceso flag.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAudit
    {
        public Int64 AuditID { get; set; }
        public string Type { get; set; }
        public string TableName { get; set; }
        public string PrimaryKeyField { get; set; }
        public string PrimaryKeyValue { get; set; }
        public string FieldName { get; set; }
        public string OldValue { get; set; }
        public string NewValue { get; set; }
        public DateTime UpdateDate { get; set; }
        public string Usuario_ID { get; set; }
        public string UsuarioBD { get; set; }
        public string Module { get; set; }
        public string MsgError { get; set; }
        public Boolean EsProceso { get; set; }
        /// <summary>
        /// AuditID is a 64-bit key that starts at 0, EsProceso keeps its default false, and
        /// UpdateDate starts at 1900-01-01 as a not-yet-set marker.
        /// </summary>
        public TRegAudit()
        {
            AuditID = 0;
            Type = "";
            TableName = "";
            PrimaryKeyField = "";
            PrimaryKeyValue = "";
            FieldName = "";
            OldValue = "";
            NewValue = "";
            UpdateDate = new DateTime(1900, 1, 1);
            Usuario_ID = "";
            UsuarioBD = "";
            Module = "";
            MsgError = "";
        }
    }
}
