''' <summary>
''' Holds one record of two string codes, two Long values, eight Double scalars and eight dynamic
''' arrays; each array must be ReDim'd before indexing, and copying the structure shares those
''' arrays.
''' </summary>
Structure Masas
    Dim CodMasa As String
    Dim CodVierteA As String
    Dim OrdenFlujo As Long
    Dim TipoMas As Long
    Dim longitud As Double
    Dim Volumen As Double
    Dim Qentr As Double
    Dim Dem As Double
    Dim ret As Double
    Dim Qeco As Double
    Dim Qsal As Double
    Dim Def As Double
    Dim Carga() As Double
    Dim K() As Double
    Dim K20() As Double
    Dim M_ent() As Double
    Dim M_sal() As Double
    Dim Porc_Fallos() As Long
    Dim M_emb() As Double
    Dim Co() As Double

End Structure
