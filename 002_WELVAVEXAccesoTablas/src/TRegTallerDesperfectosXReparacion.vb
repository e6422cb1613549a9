' Plain record linking one Reparacion_Id to one Desperfecto_Id, together with Taller_Id, category,
' subcategory and brand ids and an update date. An instance carries a single link, so several
' Desperfecto_Id values on the same repair take several instances. Initialize resets all ids to 0
' and the date to 1 January 1900.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    Public Class TRegTallerDesperfectosXReparacion
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Taller_Id() As Integer
            Get
                Return _Taller_Id
            End Get
            Set(ByVal value As Integer)
                _Taller_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Reparacion_Id is Long while the other ids are Integer, matching
        ''' TRegTallerReparacionBitacora, so repair ids can exceed the Integer range.
        ''' </summary>
        Public Property Reparacion_Id() As Long
            Get
                Return _Reparacion_Id
            End Get
            Set(ByVal value As Long)
                _Reparacion_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Categoria_Id, Subcategoria_Id and Marca_Id are stored independently; nothing checks that
        ''' the subcategory belongs to the category.
        ''' </summary>
        Public Property Categoria_Id() As Integer
            Get
                Return _Categoria_Id
            End Get
            Set(ByVal value As Integer)
                _Categoria_Id = value
            End Set
        End Property
        Public Property Subcategoria_Id() As Integer
            Get
                Return _Subcategoria_Id
            End Get
            Set(ByVal value As Integer)
                _Subcategoria_Id = value
            End Set
        End Property
        Public Property Marca_Id() As Integer
            Get
                Return _Marca_Id
            End Get
            Set(ByVal value As Integer)
                _Marca_Id = value
            End Set
        End Property
        Public Property Desperfecto_Id() As Integer
            Get
                Return _Desperfecto_Id
            End Get
            Set(ByVal value As Integer)
                _Desperfecto_Id = value
            End Set
        End Property
        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _Taller_Id As Integer
        Private _Reparacion_Id As Long
        Private _Categoria_Id As Integer
        Private _Subcategoria_Id As Integer
        Private _Marca_Id As Integer
        Private _Desperfecto_Id As Integer
        Private _Fec_Actualizacion As Date

        Public Sub Initialize()
            _Emp_Id = 0
            _Taller_Id = 0
            _Reparacion_Id = 0
            _Categoria_Id = 0
            _Subcategoria_Id = 0
            ' Marca_Id resets to 0 here, whereas TRegTallerArticulo resets its Marca_Id to 1, so
            ' the two records disagree on the reset value.
            _Marca_Id = 0
            _Desperfecto_Id = 0
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class

End Namespace
