' Pairs a company, a policy and a branch id through private fields and plain properties, and
' Initialize resets all three to zero.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegPrecioPoliticaSucursal
#Region "Declaraciones"
        Dim _Emp_Id As Integer
        ''' <summary>
        ''' Politica_Id is an Integer here while the other price policy classes use Long, so copying
        ''' their Politica_Id into this one is a narrowing conversion that overflows above
        ''' Integer.MaxValue.
        ''' </summary>
        Dim _Politica_Id As Integer
        Dim _Suc_Id As Integer
#End Region

#Region "Propiedades"
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Politica_Id() As Integer
            Get
                Return _Politica_Id
            End Get
            Set(value As Integer)
                _Politica_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(value As Integer)
                _Suc_Id = value
            End Set
        End Property

#End Region
        Public Sub New()
        End Sub
        Public Sub Initialize()
            _Emp_Id = 0
            _Politica_Id = 0
            _Suc_Id = 0
        End Sub

    End Class
End Namespace
