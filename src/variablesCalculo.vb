Friend Module variablesCalculo
    Public Fecha As String
    ''' <summary>
    ''' Module fields have one copy for the whole program. These arrays stay Nothing until ReDim, so
    ''' an earlier read throws.
    ''' </summary>
    Public Q() As Double
    Public Qeco(,) As Double
    Public Dem(,) As Double
    Public DemVar() As Double
    Public Tagua(,) As Double
    Public CodQobs() As String
    Public Qobs() As Double
    Public LocQobs() As Long
    Public CodVobs() As String
    Public Vobs() As Double
    Public LocVobs() As Long
    Public Codigo_Error As String
    Public nom_contam() As String
    Public nom_arch_res() As String
    Public Tecta() As Double
    'Variables que guardan los umbrales a evaluar durante el proceso
    Public Umbrales() As Double
    'Almacena los valores naturales del modelo
    Public Natural() As Double
    Public FM(,) As Double
End Module
