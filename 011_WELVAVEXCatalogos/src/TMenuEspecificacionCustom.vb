''' <summary>
''' The 30 specification fields use 1015–1044, continuing after the supplier fields that end at 1014
''' in TMenuCampoCustom. This keeps all custom-field numbers distinct.
''' </summary>
Public Enum TMenuEspecificacionCustom As Integer
    ''' <summary>
    ''' Sits outside the 1015–1044 block, so it cannot collide with any specification field number
    ''' in this enum.
    ''' </summary>
    Articulo = 291
    ''' <summary>
    ''' Each value equals 1014 plus the field's suffix: EspecificacionCampo12 is 1014 + 12 = 1026,
    ''' so an integer computed as 1014 + n converts back to field n.
    ''' </summary>
    EspecificacionCampo1 = 1015
    EspecificacionCampo2 = 1016
    EspecificacionCampo3 = 1017
    EspecificacionCampo4 = 1018
    EspecificacionCampo5 = 1019
    EspecificacionCampo6 = 1020
    EspecificacionCampo7 = 1021
    EspecificacionCampo8 = 1022
    EspecificacionCampo9 = 1023
    EspecificacionCampo10 = 1024
    EspecificacionCampo11 = 1025
    EspecificacionCampo12 = 1026
    EspecificacionCampo13 = 1027
    EspecificacionCampo14 = 1028
    EspecificacionCampo15 = 1029
    EspecificacionCampo16 = 1030
    EspecificacionCampo17 = 1031
    EspecificacionCampo18 = 1032
    EspecificacionCampo19 = 1033
    EspecificacionCampo20 = 1034
    EspecificacionCampo21 = 1035
    EspecificacionCampo22 = 1036
    EspecificacionCampo23 = 1037
    EspecificacionCampo24 = 1038
    EspecificacionCampo25 = 1039
    EspecificacionCampo26 = 1040
    EspecificacionCampo27 = 1041
    EspecificacionCampo28 = 1042
    EspecificacionCampo29 = 1043
    ''' <summary>
    ''' This is the last specification field, and 1044 − 1015 + 1 = 30 shows the run has no gaps or
    ''' duplicates.
    ''' </summary>
    EspecificacionCampo30 = 1044
End Enum
