' Plain data classes that Newtonsoft.Json fills when it deserializes electronic-invoicing
' responses; nothing here parses or validates, and each property only stores what the serializer
' or a caller assigns. TRespuestaInfile is a flat response shape. TRespuestasInfileESA wraps a
' single TRespInfile whose properties hold the nested TErrores, TRespuesta, TRespuesta_DGI and
' TJson objects, following the nesting of the JSON. By default Json.NET matches JSON keys to
' property names without regard to case, so the property names are the wire contract. Renaming one
' leaves it Nothing after deserialization unless a JsonProperty attribute keeps the old key.
Imports Newtonsoft.Json

''' <summary>
''' Flat response shape. Keys missing from the payload leave the strings as Nothing and
''' cantidad_errores as 0, so a count of 0 cannot by itself tell "no errors reported" apart from
''' "key missing".
''' </summary>
Public Class TRespuestaInfile
    Private _respuesta As String
    Private _origen As String
    Private _cantidad_errores As Integer
    Private _descripcion As String
    Private _uuid As String
    Private _serie As String
    Private _numero As String
    Private _detalle As String
    Private _xml_certificado As String
    Private _mensaje_error As String
    Public Property respuesta As String
        Get
            Return _respuesta
        End Get
        Set(value As String)
            _respuesta = value
        End Set
    End Property

    Public Property origen As String
        Get
            Return _origen
        End Get
        Set(value As String)
            _origen = value
        End Set
    End Property

    Public Property cantidad_errores As Integer
        Get
            Return _cantidad_errores
        End Get
        Set(value As Integer)
            _cantidad_errores = value
        End Set
    End Property

    Public Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    Public Property uuid As String
        Get
            Return _uuid
        End Get
        Set(value As String)
            _uuid = value
        End Set
    End Property

    Public Property serie As String
        Get
            Return _serie
        End Get
        Set(value As String)
            _serie = value
        End Set
    End Property

    Public Property numero As String
        Get
            Return _numero
        End Get
        Set(value As String)
            _numero = value
        End Set
    End Property

    Public Property detalle As String
        Get
            Return _detalle
        End Get
        Set(value As String)
            _detalle = value
        End Set
    End Property

    Public Property xml_certificado As String
        Get
            Return _xml_certificado
        End Get
        Set(value As String)
            _xml_certificado = value
        End Set
    End Property

    Public Property mensaje_error As String
        Get
            Return _mensaje_error
        End Get
        Set(value As String)
            _mensaje_error = value
        End Set
    End Property

End Class

''' <summary>
''' Envelope whose only member is respInfile. Callers reach every other value through chains such as
''' respInfile.respuesta_dgi.selloRecibido, and any link in that chain is Nothing when its JSON
''' object is absent or null, so each step needs a check before use.
''' </summary>
Public Class TRespuestasInfileESA
    Private _respInfile As TRespInfile
    Public Property respInfile As TRespInfile
        Get
            Return _respInfile
        End Get
        Set(value As TRespInfile)
            _respInfile = value
        End Set
    End Property

    Public Class TRespInfile
        Private _ok As Boolean
        ''' <summary>
        ''' A Boolean defaults to False, so a payload with no ok key reads the same as an explicit
        ''' false.
        ''' </summary>
        Public Property ok As Boolean
            Get
                Return _ok
            End Get
            Set(value As Boolean)
                _ok = value
            End Set
        End Property

        Private _mensaje As String
        Public Property mensaje As String
            Get
                Return _mensaje
            End Get
            Set(value As String)
                _mensaje = value
            End Set
        End Property

        Private _errores As TErrores
        ''' <summary>
        ''' A single object rather than a list: each error arrives as a string under its own key
        ''' inside it.
        ''' </summary>
        Public Property errores As TErrores
            Get
                Return _errores
            End Get
            Set(value As TErrores)
                _errores = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as text exactly as received; nothing here resolves the path or checks that it
        ''' exists.
        ''' </summary>
        Private _pdf_path As String
        Public Property pdf_path As String
            Get
                Return _pdf_path
            End Get
            Set(value As String)
                _pdf_path = value
            End Set
        End Property

        Private _respuesta As TRespuestasInfileESA.TRespuesta
        Public Property respuesta As TRespuestasInfileESA.TRespuesta
            Get
                Return _respuesta
            End Get
            Set(value As TRespuestasInfileESA.TRespuesta)
                _respuesta = value
            End Set
        End Property

        Private _respuesta_dgi As TRespuestasInfileESA.TRespuesta_DGI
        Public Property respuesta_dgi As TRespuestasInfileESA.TRespuesta_DGI
            Get
                Return _respuesta_dgi
            End Get
            Set(value As TRespuestasInfileESA.TRespuesta_DGI)
                _respuesta_dgi = value
            End Set
        End Property

        Private _json As TRespuestasInfileESA.TJson
        Public Property json As TRespuestasInfileESA.TJson
            Get
                Return _json
            End Get
            Set(value As TRespuestasInfileESA.TJson)
                _json = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Each property takes the value under the JSON key of the same name. All of them are typed
    ''' String, so a JSON array or object under any of these keys makes Json.NET throw during
    ''' deserialization instead of yielding Nothing.
    ''' </summary>
    Public Class TErrores
        Private _errores As String

        Private _receptor As String
        Private _receptor_nombre As String
        Private _correo As String
        Private _retener_iva As String
        Private _pagos As String
        Private _error As String

        Public Property errores As String
            Get
                Return _errores
            End Get
            Set(value As String)
                _errores = value
            End Set
        End Property

        Public Property receptor_nombre As String
            Get
                Return _receptor_nombre
            End Get
            Set(value As String)
                _receptor_nombre = value
            End Set
        End Property

        Public Property receptor As String
            Get
                Return _receptor
            End Get
            Set(value As String)
                _receptor = value
            End Set
        End Property

        Public Property correo As String
            Get
                Return _correo
            End Get
            Set(value As String)
                _correo = value
            End Set
        End Property

        Public Property retener_iva As String
            Get
                Return _retener_iva
            End Get
            Set(value As String)
                _retener_iva = value
            End Set
        End Property

        Public Property pagos As String
            Get
                Return _pagos
            End Get
            Set(value As String)
                _pagos = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute binds the JSON key error to this property. Renaming erro keeps the wire
        ''' name intact, while removing the attribute would stop the value from being read. Error is
        ''' a Visual Basic keyword, which is why the property name differs from the key.
        ''' </summary>
        <JsonProperty("error")>
        Public Property erro As String
            Get
                Return _error
            End Get
            Set(value As String)
                _error = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Json.NET by default binds only public properties, so the five properties here take part in
    ''' deserialization. fechaEmision stays a string, which means any date handling falls to the
    ''' caller.
    ''' </summary>
    Public Class TRespuesta
        Private _codigoGeneracion As String
        Private _numeroControl As String
        Private _visible As String
        Private _identificador As String
        Private _fechaEmision As String
        Private _selloRecepcion As String

        Public Property codigoGeneracion As String
            Get
                Return _codigoGeneracion
            End Get
            Set(value As String)
                _codigoGeneracion = value
            End Set
        End Property

        Public Property numeroControl As String
            Get
                Return _numeroControl
            End Get
            Set(value As String)
                _numeroControl = value
            End Set
        End Property

        Public Property identificador As String
            Get
                Return _identificador
            End Get
            Set(value As String)
                _identificador = value
            End Set
        End Property

        Public Property fechaEmision As String
            Get
                Return _fechaEmision
            End Get
            Set(value As String)
                _fechaEmision = value
            End Set
        End Property

        Public Property selloRecepcion As String
            Get
                Return _selloRecepcion
            End Get
            Set(value As String)
                _selloRecepcion = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Auto-implemented properties, unlike the rest of the file, but Json.NET binds them in the
    ''' same way as the explicit ones. fhProcesamiento is kept as text rather than converted to a
    ''' date.
    ''' </summary>
    Public Class TRespuesta_DGI
        Public Property version As String
        Public Property ambiente As String
        Public Property versionApp As String
        Public Property estado As String
        Public Property codigoGeneracion As String
        Public Property selloRecibido As String
        Public Property fhProcesamiento As String
        Public Property clasificaMsg As String
        Public Property codigoMsg As String
        Public Property descripcionMsg As String
        ''' <summary>
        ''' Typed Object(), so Json.NET fills each element with a primitive CLR value such as String
        ''' or Long for plain JSON values, and with a JObject or JArray for nested ones; readers
        ''' must check the element type before using it.
        ''' </summary>
        Public Property observaciones As Object()
        Public Property comentarios As String

    End Class

    ''' <summary>
    ''' selloRecibido also appears on TRespuesta_DGI. The two objects receive it from different
    ''' places in the JSON, and nothing here keeps them in agreement.
    ''' </summary>
    Public Class TJson
        'Respor DGI
        Public Property firmaElectronica As String
        Public Property selloRecibido As String
    End Class


End Class
