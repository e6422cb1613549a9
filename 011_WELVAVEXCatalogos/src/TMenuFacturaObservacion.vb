''' <summary>
''' Integer codes for one Factura value plus forty-seven observation-field values starting at 2000.
''' Most field values follow their suffix, so FacturaObservacionCampo1 is 2000 and Campo10 is 2009
''' (2000 + 10 − 1). FacturaObservacionCampo28 is the exception: it holds 2047, which leaves 2027
''' unassigned and makes 2047 the largest value. Any mapping between a field's suffix and its number
''' therefore has to treat that member separately. Because the enum is declared As Integer, its
''' values convert to and from Integer directly.
''' </summary>
Public Enum TMenuFacturaObservacion As Integer
    Factura = 294
    FacturaObservacionCampo1 = 2000
    FacturaObservacionCampo2 = 2001
    FacturaObservacionCampo3 = 2002
    FacturaObservacionCampo4 = 2003
    FacturaObservacionCampo5 = 2004
    FacturaObservacionCampo6 = 2005
    FacturaObservacionCampo7 = 2006
    FacturaObservacionCampo8 = 2007
    FacturaObservacionCampo9 = 2008
    FacturaObservacionCampo10 = 2009
    FacturaObservacionCampo11 = 2010
    FacturaObservacionCampo12 = 2011
    FacturaObservacionCampo13 = 2012
    FacturaObservacionCampo14 = 2013
    FacturaObservacionCampo15 = 2014
    FacturaObservacionCampo16 = 2015
    FacturaObservacionCampo17 = 2016
    FacturaObservacionCampo18 = 2017
    FacturaObservacionCampo19 = 2018
    FacturaObservacionCampo20 = 2019
    FacturaObservacionCampo21 = 2020
    FacturaObservacionCampo22 = 2021
    FacturaObservacionCampo23 = 2022
    FacturaObservacionCampo24 = 2023
    FacturaObservacionCampo25 = 2024
    FacturaObservacionCampo26 = 2025
    FacturaObservacionCampo27 = 2026
    FacturaObservacionCampo28 = 2047
    FacturaObservacionCampo29 = 2028
    FacturaObservacionCampo30 = 2029
    FacturaObservacionCampo31 = 2030
    FacturaObservacionCampo32 = 2031
    FacturaObservacionCampo33 = 2032
    FacturaObservacionCampo34 = 2033
    FacturaObservacionCampo35 = 2034
    FacturaObservacionCampo36 = 2035
    FacturaObservacionCampo37 = 2036
    FacturaObservacionCampo38 = 2037
    FacturaObservacionCampo39 = 2038
    FacturaObservacionCampo40 = 2039
    FacturaObservacionCampo41 = 2040
    FacturaObservacionCampo42 = 2041
    FacturaObservacionCampo43 = 2042
    FacturaObservacionCampo44 = 2043
    FacturaObservacionCampo45 = 2044
    FacturaObservacionCampo46 = 2045
    FacturaObservacionCampo47 = 2046
End Enum
