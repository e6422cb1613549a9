' Defines the Factura and FacturaDetalle data contracts that carry an invoice and its lines to and
' from a WCF service, where DataContractSerializer turns each DataMember property into an XML
' element named after the property. A Factura holds header values plus arrays of FacturaDetalle
' and of other contract types from the same WCF_FE namespace, so one Factura serializes as a
' single nested graph. Both classes follow the same pattern: a private backing field per member, a
' setter that writes only on a real change and then raises PropertyChanged, and an ExtensionData
' slot that keeps unknown incoming elements. Nothing here computes or checks amounts; totals and
' line values are stored exactly as callers set them.
Option Strict On
Option Explicit On

Imports System

Namespace WCF_FE
    
    ''' <summary>
    ''' Invoice header contract; the contract name and namespace must match the service's contract
    ''' exactly, or the serializer reads elements from a different namespace and leaves every member
    ''' at its default. With no Order on any DataMember, the serializer writes elements in ordinal
    ''' alphabetical order of the property names (Caja, ClaveReferencia, CondicionVenta, Detalle,
    ''' Detalle_Impuestos, ...), so a renamed or added property moves on the wire by its name, not
    ''' by its place in this class.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="Factura", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class Factura
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements the serializer received but this contract does not define. NonSerialized
        ''' keeps it out of the SerializableAttribute-based formatters only, so that path drops the
        ''' unknown data while DataContractSerializer still uses it through ExtensionData.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField, here and on each data field below, lets a formatter using the
        ''' SerializableAttribute path read a stream that lacks this field without failing, leaving
        ''' the field at its default (0, Nothing, False or a zero Date).
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CajaField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClaveReferenciaField As String
        
        ''' <summary>
        ''' Backing field for a type from the same namespace; its setter compares with Equals rather
        ''' than by reference, like the numeric fields.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CondicionVentaField As WELVAVEX.FacturacionElectronica.WCF_FE.CondicionVenta
        
        ''' <summary>
        ''' Line items of the invoice. The array is held and returned as is, so code that edits
        ''' elements or slots in place changes this Factura directly and raises no PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetalleField() As WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalle
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Detalle_ImpuestosField() As WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalleImpuestos
        
        ''' <summary>
        ''' A Date field defaults to DateTime.MinValue when the element is absent or never set, not
        ''' to Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaImpresionField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdEmisorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdOrigenField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdReceptorField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LDFASField As Boolean
        
        ''' <summary>
        ''' Plain string array; each entry is serialized as a string element, and a Nothing array is
        ''' written as a nil element rather than omitted, since EmitDefaultValue is left at its
        ''' default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MediosPagoField() As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModuloField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MonedaField As WELVAVEX.FacturacionElectronica.WCF_FE.Moneda
        
        ''' <summary>
        ''' The monetary header amounts below are independent Decimal fields; no code here sums the
        ''' lines into them, so keeping MontoTotal consistent with Subtotal, MontoDescuento and
        ''' MontoImpuesto is the caller's job.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoDescuentoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoImpuestoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoTotalField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NociaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumDocumentoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OrigenField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OtrosField() As WELVAVEX.FacturacionElectronica.WCF_FE.OtroTexto
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OtrosCargosField() As WELVAVEX.FacturacionElectronica.WCF_FE.OtrosCargos
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PlazoCreditoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RazonReferenciaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SituacionComprobanteField As WELVAVEX.FacturacionElectronica.WCF_FE.SituacionComprobante
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SubDocTipoConsecField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SubtotalField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SucursalField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoCambioField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoDocField As WELVAVEX.FacturacionElectronica.WCF_FE.TipoDocumento
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoDocReferenciaField As String
        
        ''' <summary>
        ''' Implements IExtensibleDataObject so a Factura read from a newer service version writes
        ''' its extra elements back out unchanged when sent again. Browsable(False) hides it from
        ''' designers and property grids. Its setter raises no PropertyChanged, unlike the data
        ''' members.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' DataMember with default settings: the element name is the property name, and IsRequired
        ''' is False, so a missing Caja element leaves the value at 0 instead of failing
        ''' deserialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Caja() As Long
            Get
                Return Me.CajaField
            End Get
            Set
                ' Value comparison: assigning the value already stored neither writes the field
                ' nor raises PropertyChanged, which keeps bound handlers from looping when they
                ' write back the same value.
                If (Me.CajaField.Equals(value) <> true) Then
                    Me.CajaField = value
                    Me.RaisePropertyChanged("Caja")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Strings are compared by reference in the setter below, not by content.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClaveReferencia() As String
            Get
                Return Me.ClaveReferenciaField
            End Get
            Set
                ' ReferenceEquals means two distinct string instances with equal text, such as
                ' "A1" built twice at run time, still count as a change: the field is replaced and
                ' PropertyChanged fires. Setting Nothing when already Nothing does nothing.
                If (Object.ReferenceEquals(Me.ClaveReferenciaField, value) <> true) Then
                    Me.ClaveReferenciaField = value
                    Me.RaisePropertyChanged("ClaveReferencia")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The setter calls Equals on the stored field, so it depends on the field holding a value
        ''' it can call Equals on.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CondicionVenta() As WELVAVEX.FacturacionElectronica.WCF_FE.CondicionVenta
            Get
                Return Me.CondicionVentaField
            End Get
            Set
                If (Me.CondicionVentaField.Equals(value) <> true) Then
                    Me.CondicionVentaField = value
                    Me.RaisePropertyChanged("CondicionVenta")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Array of FacturaDetalle lines. Replacing the array with a different instance raises
        ''' PropertyChanged("Detalle"); adding to or changing elements of the same array does not,
        ''' so listeners see only whole-array swaps.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Detalle() As WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalle()
            Get
                Return Me.DetalleField
            End Get
            Set
                ' Reference check: assigning the same array object back, even after editing it, is
                ' treated as no change.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> true) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Separate array of per-line tax entries; nothing in this class links its entries to the
        ''' Detalle array, so matching them up is left to the code that fills both.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Detalle_Impuestos() As WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalleImpuestos()
            Get
                Return Me.Detalle_ImpuestosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.Detalle_ImpuestosField, value) <> true) Then
                    Me.Detalle_ImpuestosField = value
                    Me.RaisePropertyChanged("Detalle_Impuestos")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Date value written by the serializer in its XML date-time form, including its Kind.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaImpresion() As Date
            Get
                Return Me.FechaImpresionField
            End Get
            Set
                ' DateTime.Equals compares ticks only, so assigning the same instant with a
                ' different Kind (for example Utc over Unspecified) is seen as no change and the
                ' stored Kind stays as it was.
                If (Me.FechaImpresionField.Equals(value) <> true) Then
                    Me.FechaImpresionField = value
                    Me.RaisePropertyChanged("FechaImpresion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdEmisor() As String
            Get
                Return Me.IdEmisorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdEmisorField, value) <> true) Then
                    Me.IdEmisorField = value
                    Me.RaisePropertyChanged("IdEmisor")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdOrigen() As String
            Get
                Return Me.IdOrigenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdOrigenField, value) <> true) Then
                    Me.IdOrigenField = value
                    Me.RaisePropertyChanged("IdOrigen")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IdReceptor is a Long while IdEmisor and IdOrigen are strings; with Option Strict On, a
        ''' string identifier must be converted explicitly before it is assigned here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdReceptor() As Long
            Get
                Return Me.IdReceptorField
            End Get
            Set
                If (Me.IdReceptorField.Equals(value) <> true) Then
                    Me.IdReceptorField = value
                    Me.RaisePropertyChanged("IdReceptor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean member; a missing element leaves it False, which cannot be told apart from an
        ''' explicit False after deserialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LDFAS() As Boolean
            Get
                Return Me.LDFASField
            End Get
            Set
                If (Me.LDFASField.Equals(value) <> true) Then
                    Me.LDFASField = value
                    Me.RaisePropertyChanged("LDFAS")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Same array semantics as Detalle: only assigning a different array instance counts as a
        ''' change.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MediosPago() As String()
            Get
                Return Me.MediosPagoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MediosPagoField, value) <> true) Then
                    Me.MediosPagoField = value
                    Me.RaisePropertyChanged("MediosPago")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Modulo() As Integer
            Get
                Return Me.ModuloField
            End Get
            Set
                If (Me.ModuloField.Equals(value) <> true) Then
                    Me.ModuloField = value
                    Me.RaisePropertyChanged("Modulo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Moneda() As WELVAVEX.FacturacionElectronica.WCF_FE.Moneda
            Get
                Return Me.MonedaField
            End Get
            Set
                If (Me.MonedaField.Equals(value) <> true) Then
                    Me.MonedaField = value
                    Me.RaisePropertyChanged("Moneda")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Header discount amount, stored as given with no check against the line discounts.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoDescuento() As Decimal
            Get
                Return Me.MontoDescuentoField
            End Get
            Set
                ' Decimal.Equals ignores scale, so with 1.0 stored, assigning 1.00 is not a
                ' change: the field keeps 1.0 and is serialized as 1.0, not 1.00.
                If (Me.MontoDescuentoField.Equals(value) <> true) Then
                    Me.MontoDescuentoField = value
                    Me.RaisePropertyChanged("MontoDescuento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoImpuesto() As Decimal
            Get
                Return Me.MontoImpuestoField
            End Get
            Set
                If (Me.MontoImpuestoField.Equals(value) <> true) Then
                    Me.MontoImpuestoField = value
                    Me.RaisePropertyChanged("MontoImpuesto")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Stored total, not computed; for example Subtotal 100, MontoDescuento 10 and
        ''' MontoImpuesto 11.7 do not set MontoTotal to 101.7 unless the caller assigns it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoTotal() As Decimal
            Get
                Return Me.MontoTotalField
            End Get
            Set
                If (Me.MontoTotalField.Equals(value) <> true) Then
                    Me.MontoTotalField = value
                    Me.RaisePropertyChanged("MontoTotal")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nocia() As String
            Get
                Return Me.NociaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NociaField, value) <> true) Then
                    Me.NociaField = value
                    Me.RaisePropertyChanged("Nocia")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumDocumento() As String
            Get
                Return Me.NumDocumentoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NumDocumentoField, value) <> true) Then
                    Me.NumDocumentoField = value
                    Me.RaisePropertyChanged("NumDocumento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Origen() As String
            Get
                Return Me.OrigenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OrigenField, value) <> true) Then
                    Me.OrigenField = value
                    Me.RaisePropertyChanged("Origen")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Array of another contract type from this namespace; a Nothing value is sent as a nil
        ''' element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Otros() As WELVAVEX.FacturacionElectronica.WCF_FE.OtroTexto()
            Get
                Return Me.OtrosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OtrosField, value) <> true) Then
                    Me.OtrosField = value
                    Me.RaisePropertyChanged("Otros")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Array of extra charges; as with the other arrays, in-place edits raise no notification.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OtrosCargos() As WELVAVEX.FacturacionElectronica.WCF_FE.OtrosCargos()
            Get
                Return Me.OtrosCargosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OtrosCargosField, value) <> true) Then
                    Me.OtrosCargosField = value
                    Me.RaisePropertyChanged("OtrosCargos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PlazoCredito() As String
            Get
                Return Me.PlazoCreditoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PlazoCreditoField, value) <> true) Then
                    Me.PlazoCreditoField = value
                    Me.RaisePropertyChanged("PlazoCredito")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RazonReferencia() As String
            Get
                Return Me.RazonReferenciaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RazonReferenciaField, value) <> true) Then
                    Me.RazonReferenciaField = value
                    Me.RaisePropertyChanged("RazonReferencia")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Compared with Equals like the other non-string, non-array members.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SituacionComprobante() As WELVAVEX.FacturacionElectronica.WCF_FE.SituacionComprobante
            Get
                Return Me.SituacionComprobanteField
            End Get
            Set
                If (Me.SituacionComprobanteField.Equals(value) <> true) Then
                    Me.SituacionComprobanteField = value
                    Me.RaisePropertyChanged("SituacionComprobante")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SubDocTipoConsec() As String
            Get
                Return Me.SubDocTipoConsecField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SubDocTipoConsecField, value) <> true) Then
                    Me.SubDocTipoConsecField = value
                    Me.RaisePropertyChanged("SubDocTipoConsec")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Header subtotal, independent of the Subtotal values on each FacturaDetalle line.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Subtotal() As Decimal
            Get
                Return Me.SubtotalField
            End Get
            Set
                If (Me.SubtotalField.Equals(value) <> true) Then
                    Me.SubtotalField = value
                    Me.RaisePropertyChanged("Subtotal")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Sucursal() As String
            Get
                Return Me.SucursalField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SucursalField, value) <> true) Then
                    Me.SucursalField = value
                    Me.RaisePropertyChanged("Sucursal")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Exchange rate as a Decimal; when the element is absent it deserializes to 0, so code
        ''' dividing or multiplying by it must handle that case.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoCambio() As Decimal
            Get
                Return Me.TipoCambioField
            End Get
            Set
                If (Me.TipoCambioField.Equals(value) <> true) Then
                    Me.TipoCambioField = value
                    Me.RaisePropertyChanged("TipoCambio")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Document type member; changing only its value, not its instance, is what the Equals
        ''' check detects.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoDoc() As WELVAVEX.FacturacionElectronica.WCF_FE.TipoDocumento
            Get
                Return Me.TipoDocField
            End Get
            Set
                If (Me.TipoDocField.Equals(value) <> true) Then
                    Me.TipoDocField = value
                    Me.RaisePropertyChanged("TipoDoc")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' String member compared by reference like the other strings.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoDocReferencia() As String
            Get
                Return Me.TipoDocReferenciaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoDocReferenciaField, value) <> true) Then
                    Me.TipoDocReferenciaField = value
                    Me.RaisePropertyChanged("TipoDocReferencia")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised once per effective change from any data member setter, always after the new value
        ''' is stored, so a handler reading the property sees the new value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared by all setters; Protected so a derived class can announce its own changes through
        ''' the same event.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so objects created by the
            ' serializer or used without binding pay only for building the event arguments.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<summary>
    '''Representa la información de una línea del detalle de la factura y hace referencia a los bienes o servicios que se facturan en la factura de venta.
    '''Cada línea del detalle se puede visualizar como un renglón de factura.
    '''</summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="FacturaDetalle", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class FacturaDetalle
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Unknown elements for this line are kept here, per FacturaDetalle instance, separately
        ''' from the Factura's own ExtensionData.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Line quantity as a Decimal so fractional quantities are kept; like every field here, it
        ''' is optional on the Serializable path and defaults to 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CantidadField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodArticuloField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodProdServField As String
        
        ''' <summary>
        ''' Boolean flag; a missing element and an explicit False both end up as False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Detalle_Es_ServicioField As Boolean
        
        ''' <summary>
        ''' Integer line identifier; no code here keeps it unique or in sequence across the Detalle
        ''' array, and a missing element gives 0 for every line.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDetalleField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoDescuentoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoImpuestoField As Decimal
        
        ''' <summary>
        ''' Text field compared by reference in its setter.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreArticuloField As String
        
        ''' <summary>
        ''' Tax percentage stored as given; the class applies no scale, so it does not derive
        ''' MontoImpuesto from it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PorcImpuestoField As Decimal
        
        ''' <summary>
        ''' The price fields below are three separate stored values; nothing here keeps
        ''' PrecioGravado and PrecioSinGravar in step with Precio.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrecioField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrecioGravadoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrecioSinGravarField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SubtotalField As Decimal
        
        ''' <summary>
        ''' Lets a line round-trip elements added by a newer service contract; hidden from designers
        ''' and silent on PropertyChanged.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Setting the same quantity again raises nothing; because Decimal.Equals ignores scale, 2
        ''' and 2.00 count as equal and the stored scale is kept.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cantidad() As Decimal
            Get
                Return Me.CantidadField
            End Get
            Set
                ' Value-equality guard, identical in purpose to the one on the Factura members:
                ' skip the write and the notification when nothing changed.
                If (Me.CantidadField.Equals(value) <> true) Then
                    Me.CantidadField = value
                    Me.RaisePropertyChanged("Cantidad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodArticulo() As String
            Get
                Return Me.CodArticuloField
            End Get
            Set
                ' Reference comparison: equal text in a new string instance still replaces the
                ' field and raises PropertyChanged("CodArticulo").
                If (Object.ReferenceEquals(Me.CodArticuloField, value) <> true) Then
                    Me.CodArticuloField = value
                    Me.RaisePropertyChanged("CodArticulo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodProdServ() As String
            Get
                Return Me.CodProdServField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CodProdServField, value) <> true) Then
                    Me.CodProdServField = value
                    Me.RaisePropertyChanged("CodProdServ")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Detalle_Es_Servicio() As Boolean
            Get
                Return Me.Detalle_Es_ServicioField
            End Get
            Set
                If (Me.Detalle_Es_ServicioField.Equals(value) <> true) Then
                    Me.Detalle_Es_ServicioField = value
                    Me.RaisePropertyChanged("Detalle_Es_Servicio")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Changing IdDetalle raises PropertyChanged only on this line object, not on the Factura
        ''' that holds it in its Detalle array.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdDetalle() As Integer
            Get
                Return Me.IdDetalleField
            End Get
            Set
                If (Me.IdDetalleField.Equals(value) <> true) Then
                    Me.IdDetalleField = value
                    Me.RaisePropertyChanged("IdDetalle")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Line discount; separate from the Factura header MontoDescuento, with no link between the
        ''' two.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoDescuento() As Decimal
            Get
                Return Me.MontoDescuentoField
            End Get
            Set
                If (Me.MontoDescuentoField.Equals(value) <> true) Then
                    Me.MontoDescuentoField = value
                    Me.RaisePropertyChanged("MontoDescuento")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Line tax amount, stored rather than computed from PorcImpuesto and the prices; for
        ''' example PorcImpuesto 13 and Subtotal 100 leave MontoImpuesto at whatever the caller
        ''' assigned.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoImpuesto() As Decimal
            Get
                Return Me.MontoImpuestoField
            End Get
            Set
                If (Me.MontoImpuestoField.Equals(value) <> true) Then
                    Me.MontoImpuestoField = value
                    Me.RaisePropertyChanged("MontoImpuesto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreArticulo() As String
            Get
                Return Me.NombreArticuloField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreArticuloField, value) <> true) Then
                    Me.NombreArticuloField = value
                    Me.RaisePropertyChanged("NombreArticulo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Percentage member; the Equals guard means re-entering the same rate, even with a
        ''' different number of decimals, leaves the field and listeners untouched.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PorcImpuesto() As Decimal
            Get
                Return Me.PorcImpuestoField
            End Get
            Set
                If (Me.PorcImpuestoField.Equals(value) <> true) Then
                    Me.PorcImpuestoField = value
                    Me.RaisePropertyChanged("PorcImpuesto")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Unit price; no relation to Cantidad or Subtotal is enforced here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Precio() As Decimal
            Get
                Return Me.PrecioField
            End Get
            Set
                If (Me.PrecioField.Equals(value) <> true) Then
                    Me.PrecioField = value
                    Me.RaisePropertyChanged("Precio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrecioGravado() As Decimal
            Get
                Return Me.PrecioGravadoField
            End Get
            Set
                If (Me.PrecioGravadoField.Equals(value) <> true) Then
                    Me.PrecioGravadoField = value
                    Me.RaisePropertyChanged("PrecioGravado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrecioSinGravar() As Decimal
            Get
                Return Me.PrecioSinGravarField
            End Get
            Set
                If (Me.PrecioSinGravarField.Equals(value) <> true) Then
                    Me.PrecioSinGravarField = value
                    Me.RaisePropertyChanged("PrecioSinGravar")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Line subtotal, set by the caller; for example Cantidad 3 and Precio 5 do not produce 15
        ''' here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Subtotal() As Decimal
            Get
                Return Me.SubtotalField
            End Get
            Set
                If (Me.SubtotalField.Equals(value) <> true) Then
                    Me.SubtotalField = value
                    Me.RaisePropertyChanged("Subtotal")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' One event per line object; a listener on the Factura does not receive it, so code
        ''' watching line edits must subscribe to each FacturaDetalle.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises PropertyChanged with the given member name, called by every setter after storing
        ''' the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
