using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Channels;
namespace WELVAVEX.ControlBusiness.WCF_FE {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Factura", Namespace="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio")]
    public class Factura : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ActividadEconomicaField;

		[System.Runtime.Serialization.OptionalFieldAttribute()]
		private long CajaField;

		[System.Runtime.Serialization.OptionalFieldAttribute()]
		private string ClaveReferenciaField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private CondicionVenta CondicionVentaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string DBNombreField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.FacturaDetalle[] DetalleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.FacturaDetalleImpuestos[] Detalle_ImpuestosField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.DateTime FechaImpresionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string IdEmisorField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string IdOrigenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private long IdReceptorField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool LDFASField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string[] MediosPagoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int ModuloField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private Moneda MonedaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoDescuentoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoTotalField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string NociaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string NumDocumentoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OrigenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.OtroTexto[] OtrosField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.OtrosCargos[] OtrosCargosField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string PlazoCreditoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string RazonReferenciaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ServNameField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.SituacionComprobante SituacionComprobanteField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string SubDocTipoConsecField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal SubtotalField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string SucursalField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal TipoCambioField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private WELVAVEX.ControlBusiness.WCF_FE.TipoDocumento TipoDocField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string TipoDocReferenciaField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ActividadEconomica {
            get {
                return this.ActividadEconomicaField;
            }
            set {
                if ((object.ReferenceEquals(this.ActividadEconomicaField, value) != true)) {
                    this.ActividadEconomicaField = value;
                    this.RaisePropertyChanged("ActividadEconomica");
                }
            }
        }

		[System.Runtime.Serialization.DataMemberAttribute()]
		public long Caja {
			get {
				return this.CajaField;
			}
			set {
				if ((this.CajaField.Equals(value) != true)) {
					this.CajaField = value;
					this.RaisePropertyChanged("Caja");
				}
			}
		}

		[System.Runtime.Serialization.DataMemberAttribute()]
		public string ClaveReferencia {
			get {
				return this.ClaveReferenciaField;
			}
			set {
				if ((object.ReferenceEquals(this.ClaveReferenciaField, value) != true)) {
					this.ClaveReferenciaField = value;
					this.RaisePropertyChanged("ClaveReferencia");
				}
			}
		}

		[System.Runtime.Serialization.DataMemberAttribute()]
        public CondicionVenta CondicionVenta {
            get {
                return this.CondicionVentaField;
            }
            set {
                if ((this.CondicionVentaField.Equals(value) != true)) {
                    this.CondicionVentaField = value;
                    this.RaisePropertyChanged("CondicionVenta");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DBNombre {
            get {
                return this.DBNombreField;
            }
            set {
                if ((object.ReferenceEquals(this.DBNombreField, value) != true)) {
                    this.DBNombreField = value;
                    this.RaisePropertyChanged("DBNombre");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public WELVAVEX.ControlBusiness.WCF_FE.FacturaDetalle[] Detalle {
            get {
                return this.DetalleField;
            }
            set {
                if ((object.ReferenceEquals(this.DetalleField, value) != true)) {
                    this.DetalleField = value;
                    this.RaisePropertyChanged("Detalle");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public WELVAVEX.ControlBusiness.WCF_FE.FacturaDetalleImpuestos[] Detalle_Impuestos {
            get {
                return this.Detalle_ImpuestosField;
            }
            set {
                if ((object.ReferenceEquals(this.Detalle_ImpuestosField, value) != true)) {
                    this.Detalle_ImpuestosField = value;
                    this.RaisePropertyChanged("Detalle_Impuestos");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime FechaImpresion {
            get {
                return this.FechaImpresionField;
            }
            set {
                if ((this.FechaImpresionField.Equals(value) != true)) {
                    this.FechaImpresionField = value;
                    this.RaisePropertyChanged("FechaImpresion");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IdEmisor {
            get {
                return this.IdEmisorField;
            }
            set {
                if ((object.ReferenceEquals(this.IdEmisorField, value) != true)) {
                    this.IdEmisorField = value;
                    this.RaisePropertyChanged("IdEmisor");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IdOrigen {
            get {
                return this.IdOrigenField;
            }
            set {
                if ((object.ReferenceEquals(this.IdOrigenField, value) != true)) {
                    this.IdOrigenField = value;
                    this.RaisePropertyChanged("IdOrigen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public long IdReceptor {
            get {
                return this.IdReceptorField;
            }
            set {
                if ((this.IdReceptorField.Equals(value) != true)) {
                    this.IdReceptorField = value;
                    this.RaisePropertyChanged("IdReceptor");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool LDFAS {
            get {
                return this.LDFASField;
            }
            set {
                if ((this.LDFASField.Equals(value) != true)) {
                    this.LDFASField = value;
                    this.RaisePropertyChanged("LDFAS");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string[] MediosPago {
            get {
                return this.MediosPagoField;
            }
            set {
                if ((object.ReferenceEquals(this.MediosPagoField, value) != true)) {
                    this.MediosPagoField = value;
                    this.RaisePropertyChanged("MediosPago");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int Modulo {
            get {
                return this.ModuloField;
            }
            set {
                if ((this.ModuloField.Equals(value) != true)) {
                    this.ModuloField = value;
                    this.RaisePropertyChanged("Modulo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public Moneda Moneda {
            get {
                return this.MonedaField;
            }
            set {
                if ((this.MonedaField.Equals(value) != true)) {
                    this.MonedaField = value;
                    this.RaisePropertyChanged("Moneda");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoDescuento {
            get {
                return this.MontoDescuentoField;
            }
            set {
                if ((this.MontoDescuentoField.Equals(value) != true)) {
                    this.MontoDescuentoField = value;
                    this.RaisePropertyChanged("MontoDescuento");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoImpuesto {
            get {
                return this.MontoImpuestoField;
            }
            set {
                if ((this.MontoImpuestoField.Equals(value) != true)) {
                    this.MontoImpuestoField = value;
                    this.RaisePropertyChanged("MontoImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoTotal {
            get {
                return this.MontoTotalField;
            }
            set {
                if ((this.MontoTotalField.Equals(value) != true)) {
                    this.MontoTotalField = value;
                    this.RaisePropertyChanged("MontoTotal");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Nocia {
            get {
                return this.NociaField;
            }
            set {
                if ((object.ReferenceEquals(this.NociaField, value) != true)) {
                    this.NociaField = value;
                    this.RaisePropertyChanged("Nocia");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NumDocumento {
            get {
                return this.NumDocumentoField;
            }
            set {
                if ((object.ReferenceEquals(this.NumDocumentoField, value) != true)) {
                    this.NumDocumentoField = value;
                    this.RaisePropertyChanged("NumDocumento");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Origen {
            get {
                return this.OrigenField;
            }
            set {
                if ((object.ReferenceEquals(this.OrigenField, value) != true)) {
                    this.OrigenField = value;
                    this.RaisePropertyChanged("Origen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public WELVAVEX.ControlBusiness.WCF_FE.OtroTexto[] Otros {
            get {
                return this.OtrosField;
            }
            set {
                if ((object.ReferenceEquals(this.OtrosField, value) != true)) {
                    this.OtrosField = value;
                    this.RaisePropertyChanged("Otros");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public WELVAVEX.ControlBusiness.WCF_FE.OtrosCargos[] OtrosCargos {
            get {
                return this.OtrosCargosField;
            }
            set {
                if ((object.ReferenceEquals(this.OtrosCargosField, value) != true)) {
                    this.OtrosCargosField = value;
                    this.RaisePropertyChanged("OtrosCargos");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PlazoCredito {
            get {
                return this.PlazoCreditoField;
            }
            set {
                if ((object.ReferenceEquals(this.PlazoCreditoField, value) != true)) {
                    this.PlazoCreditoField = value;
                    this.RaisePropertyChanged("PlazoCredito");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RazonReferencia {
            get {
                return this.RazonReferenciaField;
            }
            set {
                if ((object.ReferenceEquals(this.RazonReferenciaField, value) != true)) {
                    this.RazonReferenciaField = value;
                    this.RaisePropertyChanged("RazonReferencia");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ServName {
            get {
                return this.ServNameField;
            }
            set {
                if ((object.ReferenceEquals(this.ServNameField, value) != true)) {
                    this.ServNameField = value;
                    this.RaisePropertyChanged("ServName");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public SituacionComprobante SituacionComprobante {
            get {
                return this.SituacionComprobanteField;
            }
            set {
                if ((this.SituacionComprobanteField.Equals(value) != true)) {
                    this.SituacionComprobanteField = value;
                    this.RaisePropertyChanged("SituacionComprobante");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SubDocTipoConsec {
            get {
                return this.SubDocTipoConsecField;
            }
            set {
                if ((object.ReferenceEquals(this.SubDocTipoConsecField, value) != true)) {
                    this.SubDocTipoConsecField = value;
                    this.RaisePropertyChanged("SubDocTipoConsec");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal Subtotal {
            get {
                return this.SubtotalField;
            }
            set {
                if ((this.SubtotalField.Equals(value) != true)) {
                    this.SubtotalField = value;
                    this.RaisePropertyChanged("Subtotal");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Sucursal {
            get {
                return this.SucursalField;
            }
            set {
                if ((object.ReferenceEquals(this.SucursalField, value) != true)) {
                    this.SucursalField = value;
                    this.RaisePropertyChanged("Sucursal");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal TipoCambio {
            get {
                return this.TipoCambioField;
            }
            set {
                if ((this.TipoCambioField.Equals(value) != true)) {
                    this.TipoCambioField = value;
                    this.RaisePropertyChanged("TipoCambio");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public TipoDocumento TipoDoc {
            get {
                return this.TipoDocField;
            }
            set {
                if ((this.TipoDocField.Equals(value) != true)) {
                    this.TipoDocField = value;
                    this.RaisePropertyChanged("TipoDoc");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TipoDocReferencia {
            get {
                return this.TipoDocReferenciaField;
            }
            set {
                if ((object.ReferenceEquals(this.TipoDocReferenciaField, value) != true)) {
                    this.TipoDocReferenciaField = value;
                    this.RaisePropertyChanged("TipoDocReferencia");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="FacturaDetalle", Namespace="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio")]
    public class FacturaDetalle : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal BaseImponibleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal CantidadField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CodArticuloField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CodProdServField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool Detalle_Es_ServicioField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int IdDetalleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoDescuentoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string NombreArticuloField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string PartidaArancelariaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PorcImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PrecioField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PrecioGravadoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PrecioSinGravarField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal SubtotalField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal BaseImponible {
            get {
                return this.BaseImponibleField;
            }
            set {
                if ((this.BaseImponibleField.Equals(value) != true)) {
                    this.BaseImponibleField = value;
                    this.RaisePropertyChanged("BaseImponible");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal Cantidad {
            get {
                return this.CantidadField;
            }
            set {
                if ((this.CantidadField.Equals(value) != true)) {
                    this.CantidadField = value;
                    this.RaisePropertyChanged("Cantidad");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CodArticulo {
            get {
                return this.CodArticuloField;
            }
            set {
                if ((object.ReferenceEquals(this.CodArticuloField, value) != true)) {
                    this.CodArticuloField = value;
                    this.RaisePropertyChanged("CodArticulo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CodProdServ {
            get {
                return this.CodProdServField;
            }
            set {
                if ((object.ReferenceEquals(this.CodProdServField, value) != true)) {
                    this.CodProdServField = value;
                    this.RaisePropertyChanged("CodProdServ");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool Detalle_Es_Servicio {
            get {
                return this.Detalle_Es_ServicioField;
            }
            set {
                if ((this.Detalle_Es_ServicioField.Equals(value) != true)) {
                    this.Detalle_Es_ServicioField = value;
                    this.RaisePropertyChanged("Detalle_Es_Servicio");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int IdDetalle {
            get {
                return this.IdDetalleField;
            }
            set {
                if ((this.IdDetalleField.Equals(value) != true)) {
                    this.IdDetalleField = value;
                    this.RaisePropertyChanged("IdDetalle");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoDescuento {
            get {
                return this.MontoDescuentoField;
            }
            set {
                if ((this.MontoDescuentoField.Equals(value) != true)) {
                    this.MontoDescuentoField = value;
                    this.RaisePropertyChanged("MontoDescuento");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoImpuesto {
            get {
                return this.MontoImpuestoField;
            }
            set {
                if ((this.MontoImpuestoField.Equals(value) != true)) {
                    this.MontoImpuestoField = value;
                    this.RaisePropertyChanged("MontoImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NombreArticulo {
            get {
                return this.NombreArticuloField;
            }
            set {
                if ((object.ReferenceEquals(this.NombreArticuloField, value) != true)) {
                    this.NombreArticuloField = value;
                    this.RaisePropertyChanged("NombreArticulo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PartidaArancelaria {
            get {
                return this.PartidaArancelariaField;
            }
            set {
                if ((object.ReferenceEquals(this.PartidaArancelariaField, value) != true)) {
                    this.PartidaArancelariaField = value;
                    this.RaisePropertyChanged("PartidaArancelaria");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PorcImpuesto {
            get {
                return this.PorcImpuestoField;
            }
            set {
                if ((this.PorcImpuestoField.Equals(value) != true)) {
                    this.PorcImpuestoField = value;
                    this.RaisePropertyChanged("PorcImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal Precio {
            get {
                return this.PrecioField;
            }
            set {
                if ((this.PrecioField.Equals(value) != true)) {
                    this.PrecioField = value;
                    this.RaisePropertyChanged("Precio");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PrecioGravado {
            get {
                return this.PrecioGravadoField;
            }
            set {
                if ((this.PrecioGravadoField.Equals(value) != true)) {
                    this.PrecioGravadoField = value;
                    this.RaisePropertyChanged("PrecioGravado");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PrecioSinGravar {
            get {
                return this.PrecioSinGravarField;
            }
            set {
                if ((this.PrecioSinGravarField.Equals(value) != true)) {
                    this.PrecioSinGravarField = value;
                    this.RaisePropertyChanged("PrecioSinGravar");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal Subtotal {
            get {
                return this.SubtotalField;
            }
            set {
                if ((this.SubtotalField.Equals(value) != true)) {
                    this.SubtotalField = value;
                    this.RaisePropertyChanged("Subtotal");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="FacturaDetalleImpuestos", Namespace="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio")]
    public class FacturaDetalleImpuestos : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CodigoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CodigoImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CodigoTarifaField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal FactorIVAField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.DateTime FechaEmisionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int IdDetalleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int IdDetalleImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoExoneracionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoExportacionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal MontoImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string NombreInstitucionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string NumeroDocumentoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PorcImpuestoField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private decimal PorcentajeExoneraField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int PuntoPorcentualExoneraField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string TipoExoneraField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Codigo {
            get {
                return this.CodigoField;
            }
            set {
                if ((object.ReferenceEquals(this.CodigoField, value) != true)) {
                    this.CodigoField = value;
                    this.RaisePropertyChanged("Codigo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CodigoImpuesto {
            get {
                return this.CodigoImpuestoField;
            }
            set {
                if ((object.ReferenceEquals(this.CodigoImpuestoField, value) != true)) {
                    this.CodigoImpuestoField = value;
                    this.RaisePropertyChanged("CodigoImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CodigoTarifa {
            get {
                return this.CodigoTarifaField;
            }
            set {
                if ((object.ReferenceEquals(this.CodigoTarifaField, value) != true)) {
                    this.CodigoTarifaField = value;
                    this.RaisePropertyChanged("CodigoTarifa");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal FactorIVA {
            get {
                return this.FactorIVAField;
            }
            set {
                if ((this.FactorIVAField.Equals(value) != true)) {
                    this.FactorIVAField = value;
                    this.RaisePropertyChanged("FactorIVA");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime FechaEmision {
            get {
                return this.FechaEmisionField;
            }
            set {
                if ((this.FechaEmisionField.Equals(value) != true)) {
                    this.FechaEmisionField = value;
                    this.RaisePropertyChanged("FechaEmision");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int IdDetalle {
            get {
                return this.IdDetalleField;
            }
            set {
                if ((this.IdDetalleField.Equals(value) != true)) {
                    this.IdDetalleField = value;
                    this.RaisePropertyChanged("IdDetalle");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int IdDetalleImpuesto {
            get {
                return this.IdDetalleImpuestoField;
            }
            set {
                if ((this.IdDetalleImpuestoField.Equals(value) != true)) {
                    this.IdDetalleImpuestoField = value;
                    this.RaisePropertyChanged("IdDetalleImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoExoneracion {
            get {
                return this.MontoExoneracionField;
            }
            set {
                if ((this.MontoExoneracionField.Equals(value) != true)) {
                    this.MontoExoneracionField = value;
                    this.RaisePropertyChanged("MontoExoneracion");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoExportacion {
            get {
                return this.MontoExportacionField;
            }
            set {
                if ((this.MontoExportacionField.Equals(value) != true)) {
                    this.MontoExportacionField = value;
                    this.RaisePropertyChanged("MontoExportacion");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal MontoImpuesto {
            get {
                return this.MontoImpuestoField;
            }
            set {
                if ((this.MontoImpuestoField.Equals(value) != true)) {
                    this.MontoImpuestoField = value;
                    this.RaisePropertyChanged("MontoImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NombreInstitucion {
            get {
                return this.NombreInstitucionField;
            }
            set {
                if ((object.ReferenceEquals(this.NombreInstitucionField, value) != true)) {
                    this.NombreInstitucionField = value;
                    this.RaisePropertyChanged("NombreInstitucion");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NumeroDocumento {
            get {
                return this.NumeroDocumentoField;
            }
            set {
                if ((object.ReferenceEquals(this.NumeroDocumentoField, value) != true)) {
                    this.NumeroDocumentoField = value;
                    this.RaisePropertyChanged("NumeroDocumento");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PorcImpuesto {
            get {
                return this.PorcImpuestoField;
            }
            set {
                if ((this.PorcImpuestoField.Equals(value) != true)) {
                    this.PorcImpuestoField = value;
                    this.RaisePropertyChanged("PorcImpuesto");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PorcentajeExonera {
            get {
                return this.PorcentajeExoneraField;
            }
            set {
                if ((this.PorcentajeExoneraField.Equals(value) != true)) {
                    this.PorcentajeExoneraField = value;
                    this.RaisePropertyChanged("PorcentajeExonera");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int PuntoPorcentualExonera {
            get {
                return this.PuntoPorcentualExoneraField;
            }
            set {
                if ((this.PuntoPorcentualExoneraField.Equals(value) != true)) {
                    this.PuntoPorcentualExoneraField = value;
                    this.RaisePropertyChanged("PuntoPorcentualExonera");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TipoExonera {
            get {
                return this.TipoExoneraField;
            }
            set {
                if ((object.ReferenceEquals(this.TipoExoneraField, value) != true)) {
                    this.TipoExoneraField = value;
                    this.RaisePropertyChanged("TipoExonera");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
