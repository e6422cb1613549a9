' Defines five data contract classes whose values DataContractSerializer writes and reads through
' their public DataMember properties, so each property name is also its element name on the wire.
' Every class follows one pattern: a private backing field per member, a setter that stores a
' value and raises PropertyChanged only when the value differs from the stored one, and an
' ExtensionData slot. The ExtensionData slot holds elements the serializer did not recognise and
' writes them back out, so a read-modify-send round trip keeps them. The classes share no state
' and need no call order; each instance stands alone.
Option Strict On
Option Explicit On


Namespace WCF_FE
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FacturaDetalleImpuestos", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute()>  _
    Partial Public Class FacturaDetalleImpuestos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Receives elements in the incoming XML that match no DataMember of this class, so they
        ''' can be written back out on the next serialization. NonSerialized keeps it out of the
        ''' Serializable (formatter) path, which only applies to the DataContract path.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a formatter-serialized stream that lacks this field still
        ''' deserialize, leaving the field at its default. Every field in this class carries it, so
        ''' none is required on that path.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodigoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodigoImpuestoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodigoTarifaField As String
        
        ''' <summary>
        ''' Decimal fields start at 0 when no value is supplied. A missing element therefore reads
        ''' the same as an explicit 0, and code that reads this field cannot tell them apart.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FactorIVAField As Decimal
        
        ''' <summary>
        ''' Starts at Date.MinValue when nothing sets it. A missing FechaEmision element leaves that
        ''' value here rather than Nothing, because Date is a value type.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaEmisionField As Date
        
        ''' <summary>
        ''' Integer identifiers default to 0. A zero here may simply mean the element was absent
        ''' from the message.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDetalleField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDetalleImpuestoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoExoneracionField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoExportacionField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoImpuestoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreInstitucionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumeroDocumentoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PorcImpuestoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PorcentajeExoneraField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PuntoPorcentualExoneraField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoExoneraField As String
        
        ''' <summary>
        ''' The serializer fills and reads this property itself. Browsable(False) hides it from
        ''' property grids, and the setter raises no PropertyChanged, unlike the DataMember
        ''' properties.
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
        ''' The DataMember has no Name or Order set, so the element name is the property name.
        ''' Members are written in ordinal alphabetical order, which means renaming a property
        ''' changes both its wire name and its position.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Codigo() As String
            Get
                Return Me.CodigoField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a new String
                ' instance equal in text to the stored one, such as "01" built at run time, still
                ' replaces the field and raises PropertyChanged. Assigning the very same instance,
                ' or Nothing over Nothing, does neither.
                If (Object.ReferenceEquals(Me.CodigoField, value) <> true) Then
                    Me.CodigoField = value
                    ' The literal must match the property name exactly, because listeners look the
                    ' property up by this string. A typo here would silently stop bound views
                    ' refreshing this member.
                    Me.RaisePropertyChanged("Codigo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodigoImpuesto() As String
            Get
                Return Me.CodigoImpuestoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CodigoImpuestoField, value) <> true) Then
                    Me.CodigoImpuestoField = value
                    Me.RaisePropertyChanged("CodigoImpuesto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodigoTarifa() As String
            Get
                Return Me.CodigoTarifaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CodigoTarifaField, value) <> true) Then
                    Me.CodigoTarifaField = value
                    Me.RaisePropertyChanged("CodigoTarifa")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Value-typed members compare with Equals instead of ReferenceEquals, because boxing value
        ''' types would make a reference comparison always differ.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FactorIVA() As Decimal
            Get
                Return Me.FactorIVAField
            End Get
            Set
                ' Decimal.Equals ignores scale. If the field holds 13 and 13.00 is assigned, the
                ' values are equal, so the field keeps 13 and no event fires. The scale written to
                ' XML therefore stays that of the first stored value.
                If (Me.FactorIVAField.Equals(value) <> true) Then
                    Me.FactorIVAField = value
                    Me.RaisePropertyChanged("FactorIVA")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaEmision() As Date
            Get
                Return Me.FechaEmisionField
            End Get
            Set
                ' DateTime.Equals compares ticks only, not Kind. Assigning the same instant with a
                ' different Kind, for example Utc over Unspecified, is treated as no change, so
                ' the stored Kind stays as it was.
                If (Me.FechaEmisionField.Equals(value) <> true) Then
                    Me.FechaEmisionField = value
                    Me.RaisePropertyChanged("FechaEmision")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdDetalle() As Integer
            Get
                Return Me.IdDetalleField
            End Get
            Set
                ' Integer equality is exact. Setting the current value again is a no-op with no
                ' notification.
                If (Me.IdDetalleField.Equals(value) <> true) Then
                    Me.IdDetalleField = value
                    Me.RaisePropertyChanged("IdDetalle")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdDetalleImpuesto() As Integer
            Get
                Return Me.IdDetalleImpuestoField
            End Get
            Set
                If (Me.IdDetalleImpuestoField.Equals(value) <> true) Then
                    Me.IdDetalleImpuestoField = value
                    Me.RaisePropertyChanged("IdDetalleImpuesto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoExoneracion() As Decimal
            Get
                Return Me.MontoExoneracionField
            End Get
            Set
                ' The same compare-then-store rule as the other Decimal members applies. Only a
                ' numerically different amount replaces the field and notifies.
                If (Me.MontoExoneracionField.Equals(value) <> true) Then
                    Me.MontoExoneracionField = value
                    Me.RaisePropertyChanged("MontoExoneracion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoExportacion() As Decimal
            Get
                Return Me.MontoExportacionField
            End Get
            Set
                If (Me.MontoExportacionField.Equals(value) <> true) Then
                    Me.MontoExportacionField = value
                    Me.RaisePropertyChanged("MontoExportacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoImpuesto() As Decimal
            Get
                Return Me.MontoImpuestoField
            End Get
            Set
                ' Because the guard skips equal values, a listener that recomputes totals on
                ' PropertyChanged will not run when an equal amount is reassigned.
                If (Me.MontoImpuestoField.Equals(value) <> true) Then
                    Me.MontoImpuestoField = value
                    Me.RaisePropertyChanged("MontoImpuesto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreInstitucion() As String
            Get
                Return Me.NombreInstitucionField
            End Get
            Set
                ' Reference comparison again: a distinct but textually equal string triggers a
                ' store and an event.
                If (Object.ReferenceEquals(Me.NombreInstitucionField, value) <> true) Then
                    Me.NombreInstitucionField = value
                    Me.RaisePropertyChanged("NombreInstitucion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumeroDocumento() As String
            Get
                Return Me.NumeroDocumentoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NumeroDocumentoField, value) <> true) Then
                    Me.NumeroDocumentoField = value
                    Me.RaisePropertyChanged("NumeroDocumento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PorcImpuesto() As Decimal
            Get
                Return Me.PorcImpuestoField
            End Get
            Set
                ' With no Order on the DataMember, this member sits alphabetically between
                ' NumeroDocumento and PorcentajeExonera in the serialized output.
                If (Me.PorcImpuestoField.Equals(value) <> true) Then
                    Me.PorcImpuestoField = value
                    Me.RaisePropertyChanged("PorcImpuesto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PorcentajeExonera() As Decimal
            Get
                Return Me.PorcentajeExoneraField
            End Get
            Set
                If (Me.PorcentajeExoneraField.Equals(value) <> true) Then
                    Me.PorcentajeExoneraField = value
                    Me.RaisePropertyChanged("PorcentajeExonera")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PuntoPorcentualExonera() As Integer
            Get
                Return Me.PuntoPorcentualExoneraField
            End Get
            Set
                ' This member is an Integer while the neighbouring percentage members are Decimal,
                ' so it carries no fractional part. Any fractional input has to be converted
                ' before it is assigned here.
                If (Me.PuntoPorcentualExoneraField.Equals(value) <> true) Then
                    Me.PuntoPorcentualExoneraField = value
                    Me.RaisePropertyChanged("PuntoPorcentualExonera")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoExonera() As String
            Get
                Return Me.TipoExoneraField
            End Get
            Set
                ' This is the last member in ordinal order, so TipoExonera is written after every
                ' other element of this contract.
                If (Object.ReferenceEquals(Me.TipoExoneraField, value) <> true) Then
                    Me.TipoExoneraField = value
                    Me.RaisePropertyChanged("TipoExonera")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from RaisePropertyChanged after the backing field already holds the new value, so
        ''' a handler that reads the property sees the updated value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached. Setting properties on an unobserved
        ''' instance, such as during deserialization, costs only the creation of the event args.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The sender is always Me. PropertyChangedEventArgs carries only the name, so handlers
            ' must read the new value back from the property.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OtroTexto", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute()>  _
    Partial Public Class OtroTexto
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds unrecognised incoming elements for this two-member contract. The Serializable
        ''' formatter path excludes it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As String
        
        ''' <summary>
        ''' Ordinal ordering puts uppercase before lowercase, so "Valor" is written before "codigo",
        ''' in the same order as the fields are declared. Capitalising this member would move it
        ''' ahead of Valor and rename its element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private codigoField As String
        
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
        ''' If no Valor element arrives, the property reads Nothing. A caller must not assume an
        ''' empty string.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The lowercase property name is also the element name and the PropertyChanged name. All
        ''' three must stay identical for the contract and bindings to match.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property codigo() As String
            Get
                Return Me.codigoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.codigoField, value) <> true) Then
                    Me.codigoField = value
                    ' The event name is lowercase to match the property. A listener comparing
                    ' against "Codigo" would never match.
                    Me.RaisePropertyChanged("codigo")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OtrosCargos", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute()>  _
    Partial Public Class OtrosCargos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Extension slot for this contract. It is independent of the extension slots of the other
        ''' classes even when they share member names.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetalleField As String
        
        ''' <summary>
        ''' Shares the name IdDetalle with FacturaDetalleImpuestos, but the two are separate fields
        ''' in separate classes. Nothing in these classes keeps them in step.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDetalleField As Integer
        
        ''' <summary>
        ''' Defaults to 0 when absent. Porcentaje beside it is a separate field, and nothing here
        ''' derives one from the other.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoCargoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreTerceroField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumeroIdentidadTerceroField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PorcentajeField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoDocumentosField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Detalle() As String
            Get
                Return Me.DetalleField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DetalleField, value) <> true) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property
        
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
        ''' Decimal compare: 100 and 100.0 are equal, so reassigning 100.0 over 100 keeps the
        ''' original scale and raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MontoCargo() As Decimal
            Get
                Return Me.MontoCargoField
            End Get
            Set
                If (Me.MontoCargoField.Equals(value) <> true) Then
                    Me.MontoCargoField = value
                    Me.RaisePropertyChanged("MontoCargo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreTercero() As String
            Get
                Return Me.NombreTerceroField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreTerceroField, value) <> true) Then
                    Me.NombreTerceroField = value
                    Me.RaisePropertyChanged("NombreTercero")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumeroIdentidadTercero() As String
            Get
                Return Me.NumeroIdentidadTerceroField
            End Get
            Set
                ' Reference comparison means identical text from a fresh string, for example read
                ' again from a grid cell, still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.NumeroIdentidadTerceroField, value) <> true) Then
                    Me.NumeroIdentidadTerceroField = value
                    Me.RaisePropertyChanged("NumeroIdentidadTercero")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Porcentaje() As Decimal
            Get
                Return Me.PorcentajeField
            End Get
            Set
                ' Only a numerically different value updates the field and notifies. An unchanged
                ' Porcentaje leaves bound views untouched.
                If (Me.PorcentajeField.Equals(value) <> true) Then
                    Me.PorcentajeField = value
                    Me.RaisePropertyChanged("Porcentaje")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoDocumentos() As String
            Get
                Return Me.TipoDocumentosField
            End Get
            Set
                ' This is the last member in ordinal order, so TipoDocumentos is written after the
                ' other six elements.
                If (Object.ReferenceEquals(Me.TipoDocumentosField, value) <> true) Then
                    Me.TipoDocumentosField = value
                    Me.RaisePropertyChanged("TipoDocumentos")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FacturaElectronicaResultado", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute()>  _
    Partial Public Class FacturaElectronicaResultado
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Extension slot for this contract of three members. Elements beyond Clave, IdPendiente
        ''' and NumeroConsecutivo land here on read and go back out on write.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClaveField As String
        
        ''' <summary>
        ''' Stays 0 when the message omits IdPendiente, which reads the same as an explicit zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPendienteField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumeroConsecutivoField As String
        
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
        ''' Clave is serialized first because of ordinal ordering, ahead of IdPendiente and
        ''' NumeroConsecutivo.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Clave() As String
            Get
                Return Me.ClaveField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClaveField, value) <> true) Then
                    Me.ClaveField = value
                    Me.RaisePropertyChanged("Clave")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPendiente() As Integer
            Get
                Return Me.IdPendienteField
            End Get
            Set
                ' Integer Equals makes repeated assignment of the same id a silent no-op.
                If (Me.IdPendienteField.Equals(value) <> true) Then
                    Me.IdPendienteField = value
                    Me.RaisePropertyChanged("IdPendiente")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumeroConsecutivo() As String
            Get
                Return Me.NumeroConsecutivoField
            End Get
            Set
                ' Reference comparison: an equal string from another source still counts as a
                ' change and raises the event.
                If (Object.ReferenceEquals(Me.NumeroConsecutivoField, value) <> true) Then
                    Me.NumeroConsecutivoField = value
                    Me.RaisePropertyChanged("NumeroConsecutivo")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Exoneracion", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"),  _
     System.SerializableAttribute()>  _
    Partial Public Class Exoneracion
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Extension slot for this contract of two members. Unknown elements survive a
        ''' read-modify-write cycle through it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Like the other Date fields, it defaults to Date.MinValue, not Nothing, when the element
        ''' is missing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaEmisionField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumDocumentoField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaEmision() As Date
            Get
                Return Me.FechaEmisionField
            End Get
            Set
                ' Ticks-only comparison: a value with the same instant but a different Kind is
                ' ignored, and the stored Kind is kept.
                If (Me.FechaEmisionField.Equals(value) <> true) Then
                    Me.FechaEmisionField = value
                    Me.RaisePropertyChanged("FechaEmision")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumDocumento() As String
            Get
                Return Me.NumDocumentoField
            End Get
            Set
                ' Setting Nothing when the field already holds Nothing compares equal by reference
                ' and does nothing.
                If (Object.ReferenceEquals(Me.NumDocumentoField, value) <> true) Then
                    Me.NumDocumentoField = value
                    Me.RaisePropertyChanged("NumDocumento")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The same pattern as the other classes: the sender is Me, the name is the literal
            ' passed by each setter, and nothing happens when there are no handlers.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
