Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Esta enumeracion contiene los tipos de manejo de existencias para las ventas apartado "Ninguno, Trasladar, Rebajar en Creacion, Rebajar en Cancelacion"
''' </summary>
Public Enum ManejoExistenciaApartado As Integer
    ''' <summary>
    ''' Explicit values; 0, the default, means no stock handling.
    ''' </summary>
    Ninguno = 0
    Trasladar = 1
    RebajarCreacion = 2
    RebajarCancelacion = 3
End Enum
End Namespace
