''' <summary>
''' The simulation keeps its state in module fields and works in the current folder, so all tests
''' live in this one class, which xunit runs one test at a time. Each test gets its own temporary
''' folder as current folder. Every run today stops at the licence check in Main, so all but the
''' first test start behind it, as Main does.
''' </summary>
Public Class ArreaTests
    Implements IDisposable

    Private ReadOnly carpetaInicial As String = Directory.GetCurrentDirectory()
    Private ReadOnly carpeta As String = Directory.CreateTempSubdirectory("rrea").FullName

    Public Sub New()
        Directory.SetCurrentDirectory(carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(carpetaInicial)
        Directory.Delete(carpeta, True)
    End Sub

    ''' <summary>Writes Ent_Control.csv, Ent_Masas.csv, Ent_Contaminantes.csv and Ent_Aporta.csv.
    ''' The counts come from the rows given; opciones are Op_Demandas, Op_Qeco, Op_Temp, Op_Qobs and
    ''' Op_Vobs. The default contaminant A has θ 1.047, threshold 0.5 and no natural-background row.</summary>
    Private Shared Sub Entradas(masas As String(), caudales As String(), Optional opciones As String = "0;0;0;0;0",
                                Optional contaminantes As String() = Nothing)
        contaminantes = If(contaminantes, {"Nombre;A", "Archivo;Sal_A.csv", "Theta;1.047", "Umbral;0.5"})
        Dim valores = opciones.Split(";"c)
        File.WriteAllLines("Ent_Control.csv", {
            "Num_Masas;" & masas.Length, "Num_Meses;" & caudales.Length,
            "Max_Orden;" & masas.Max(Function(m) CInt(m.Split(";"c)(2))),
            "Num_Cont;" & (contaminantes(0).Split(";"c).Length - 1),
            "Op_Demandas;" & valores(0), "Op_Qeco;" & valores(1), "Op_Temp;" & valores(2),
            "Op_Qobs;" & valores(3), "Op_Vobs;" & valores(4)})
        File.WriteAllLines("Ent_Masas.csv", masas.Prepend("Codigo;VierteA;Orden;Tipo;Longitud_Volumen;Cargas;K20"))
        File.WriteAllLines("Ent_Contaminantes.csv", contaminantes)
        Tabla("Ent_Aporta.csv", caudales)
    End Sub

    ''' <summary>A monthly table with a header of the body codes in the order of Ent_Masas.csv.</summary>
    Private Shared Sub Tabla(archivo As String, ParamArray filas As String())
        Dim codigos = File.ReadLines("Ent_Masas.csv").Skip(1).Select(Function(l) l.Split(";"c)(0))
        File.WriteAllLines(archivo, filas.Prepend("Fecha;" & String.Join(";", codigos) & ";"))
    End Sub

    ''' <summary>Starts behind the licence check as Main does, then closes what Fin_Programa closes,
    ''' without calling it: it ends the process.</summary>
    Private Shared Sub Simula()
        errorProducido = Nothing
        Codigo_Error = ""
        sw_errores = New StreamWriter("Sal_rrea.err")
        Simulacion()
        For Each escritor In {sw_errores, sw_Q, sw_fallos, sw_defqeco}.Concat(sw_res.Skip(1))
            escritor?.Close()
        Next
        For Each lector In {sr_q, sr_d, sr_qobs, sr_vobs}
            lector?.Close()
        Next
    End Sub

    ''' <summary>The value of body column masa (from 1) in month row mes (from 1) of a result file.</summary>
    Private Shared Function Valor(archivo As String, mes As Integer, Optional masa As Integer = 1) As Double
        Return CDbl(File.ReadAllLines(archivo)(mes).Split(";"c)(masa))
    End Function

    Private Shared Function RaizProyecto() As String
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "example"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    <Fact>
    Sub El_programa_se_detiene_en_la_licencia_caducada()
        For Each archivo In Directory.GetFiles(Path.Combine(RaizProyecto(), "example"))
            File.Copy(archivo, Path.Combine(carpeta, Path.GetFileName(archivo)))
        Next
        Dim inicio As New ProcessStartInfo("dotnet", """" & Path.Combine(AppContext.BaseDirectory, "Rrea.dll") & """") With {
            .WorkingDirectory = carpeta}
        Using proceso = Process.Start(inicio)
            proceso.WaitForExit()
            Assert.Equal(0, proceso.ExitCode)
        End Using
        Dim log = File.ReadAllLines("Sal_rrea.err")
        Assert.Equal({"Licencia caducada", "Fin del proceso con errores"}, log.TakeLast(2))
        Assert.False(File.Exists("Sal_Caudales.csv"))
    End Sub

    <Fact>
    Sub Caudales_y_cargas_siguen_el_orden_de_rios_y_embalse()
        ' R1 (river, K 0.1/km over 10 km for A) drains into E1 (reservoir of 20, K 0.3/month for A),
        ' which drains into R2 (river, 5 km). B does not decay; its 0.1 lies under a background of 0.5.
        Entradas({"R1;E1;0;1;10;20000;1000;2.592;0", "E1;R2;1;2;20;0;0;0.01;0", "R2;MAR;2;1;5;0;0;2.592;0"},
                 {"m1;10;0;0;", "m2;10;10;0;"},
                 contaminantes:={"Nombre;A;B", "Archivo;Sal_A.csv;Sal_B.csv", "Theta;1;1", "Umbral;100;100", "Natural;0;0.5"})
        Simula()

        Assert.Equal({"m1;10.000000;10.000000;10.000000;", "m2;10.000000;20.000000;20.000000;"},
                     File.ReadAllLines("Sal_Caudales.csv").Skip(1))
        ' Month 1: the river leaves a = 2·e^-1; the reservoir starts from Co = a, with C = 10/20 + 0.3.
        Dim a = 2 * Math.Exp(-1)
        Dim mes1 = a * Math.Exp(-0.8) + a * 10 / 0.8 / 20 * (1 - Math.Exp(-0.8))
        Assert.Equal(a, Valor("Sal_A.csv", 1, 1), 0.000001)
        Assert.Equal(mes1, Valor("Sal_A.csv", 1, 2), 0.000001)
        Assert.Equal(mes1 * Math.Exp(-0.5), Valor("Sal_A.csv", 1, 3), 0.000001)
        ' Month 2: clean water doubles the flushing (C = 1.3) and Co is month 1's concentration.
        Dim mes2 = mes1 * Math.Exp(-1.3) + a * 10 / 1.3 / 20 * (1 - Math.Exp(-1.3))
        Assert.Equal(mes2, Valor("Sal_A.csv", 2, 2), 0.000001)
        Assert.Equal(mes2 * Math.Exp(-0.5), Valor("Sal_A.csv", 2, 3), 0.000001)
        Assert.Equal(0.5, Valor("Sal_B.csv", 1, 1))
    End Sub

    <Fact>
    Sub Porcentaje_de_fallos_cuenta_meses_sobre_umbral_y_sin_caudal()
        ' Concentration is 1/Q against a threshold of 0.5: months 1 and 4 fail, month 3 has no flow.
        Entradas({"R;MAR;0;1;0;1000;0"}, {"m1;1;", "m2;4;", "m3;0;", "m4;1;"})
        Simula()

        Assert.Equal("R; 50.00;25.00;", File.ReadAllLines("Sal_Porc_Fallos.csv")(1))
    End Sub

    <Fact>
    Sub Demandas_fijas_por_mes_del_ano_y_variables_por_mes_simulado()
        ' Op_Demandas 1: 12 calendar rows, the 13th month takes row 1 again.
        Entradas({"R;MAR;0;1;0;1000;0"}, Enumerable.Repeat("m;20;", 13).ToArray(), "1;0;0;0;0")
        Tabla("Ent_Demandas.csv", Enumerable.Range(1, 12).Select(Function(i) "d;" & i & ";").ToArray())
        Simula()
        Assert.Equal({19.0, 8, 19}, {Valor("Sal_Caudales.csv", 1), Valor("Sal_Caudales.csv", 12), Valor("Sal_Caudales.csv", 13)})

        ' Op_Demandas 2: one row per simulated month.
        Entradas({"R;MAR;0;1;0;1000;0"}, {"m1;20;", "m2;20;"}, "2;0;0;0;0")
        Tabla("Ent_Demandas.csv", "d1;3;", "d2;5;")
        Simula()
        Assert.Equal({17.0, 15}, {Valor("Sal_Caudales.csv", 1), Valor("Sal_Caudales.csv", 2)})

        ' A demand on a reservoir: the river below gets the load of the 6 that leave, not of the 10
        ' that enter, so it keeps the reservoir's concentration.
        Entradas({"E;R;0;2;20;10000;0", "R;MAR;1;1;0;0;0"}, {"m1;10;0;"}, "2;0;0;0;0")
        Tabla("Ent_Demandas.csv", "d1;4;0;")
        Simula()
        Assert.Equal(Valor("Sal_A.csv", 1, 1), Valor("Sal_A.csv", 1, 2), 0.000001)
    End Sub

    <Fact>
    Sub Deficit_de_caudal_ecologico()
        Entradas({"R;MAR;0;1;0;1000;0"}, {"m1;3;", "m2;6;", "m3;0;"}, "0;1;0;0;0")
        Tabla("Ent_Qeco.csv", "e;5;", "e;5;", "e;5;")
        Simula()

        Assert.Equal({"m1;40.000000;", "m2;0.000000;", "m3;100;"}, File.ReadAllLines("Sal_Def_Eco.csv").Skip(1))
    End Sub

    <Fact>
    Sub Temperatura_del_agua_corrige_las_constantes()
        ' K20 0.1/km at 25 °C becomes 0.1·1.047^5 over 10 km.
        Entradas({"R;MAR;0;1;10;10000;2.592"}, {"m1;10;"}, "0;0;1;0;0")
        Tabla("Ent_Temp.csv", "t;25;")
        Simula()

        Assert.Equal(Math.Exp(-0.1 * 1.047 ^ 5 * 10), Valor("Sal_A.csv", 1), 0.000001)
    End Sub

    <Fact>
    Sub Caudales_observados_en_los_dos_formatos()
        Entradas({"R;MAR;0;1;0;1000;0"}, {"m1;10;", "m2;10;"}, "0;0;0;1;0")
        File.WriteAllLines("Ent_Qobs.csv", {"Fecha;R;", "m1;6;", "m2;4;"})
        Simula()
        Assert.Equal({6.0, 4}, {Valor("Sal_Caudales.csv", 1), Valor("Sal_Caudales.csv", 2)})

        File.WriteAllLines("Ent_Qobs.csv", {"<NUMEROSERIES>", "1", "", "", "", "Fecha" & vbTab & "R" & vbTab,
                                            "m1" & vbTab & "7" & vbTab, "m2" & vbTab & "2" & vbTab})
        Simula()
        Assert.Equal({7.0, 2}, {Valor("Sal_Caudales.csv", 1), Valor("Sal_Caudales.csv", 2)})
    End Sub

    <Fact>
    Sub Volumen_observado_sustituye_al_del_embalse()
        ' Reservoir of 10 observed at 20, K20 0.01/day (0.3/month): C = 10/20 + 0.3 = 0.8, Co = 1.
        Entradas({"E;MAR;0;2;10;10000;0.01"}, {"m1;10;"}, "0;0;0;0;1")
        File.WriteAllLines("Ent_Vobs.csv", {"Fecha;E;", "m1;20;"})
        Simula()

        Assert.Equal(Math.Exp(-0.8) + 10000 / 0.8 / 20 / 1000 * (1 - Math.Exp(-0.8)), Valor("Sal_A.csv", 1), 0.000001)
    End Sub

    <Fact>
    Sub Factores_multiplicadores_escalan_el_ultimo_contaminante()
        Entradas({"R;MAR;0;1;0;1000;1000;0;0"}, {"m1;1;", "m2;1;"},
                 contaminantes:={"Nombre;A;B", "Archivo;Sal_A.csv;Sal_B.csv", "Theta;1;1", "Umbral;9;9"})
        Tabla("Ent_FM.csv", "m1;2;", "m2;3;")
        Simula()

        Assert.Equal({1.0, 1, 2, 3}, {Valor("Sal_A.csv", 1), Valor("Sal_A.csv", 2), Valor("Sal_B.csv", 1), Valor("Sal_B.csv", 2)})
    End Sub

    <Fact>
    Sub Errores_en_los_archivos_de_entrada()
        sw_errores = New StreamWriter("Sal_rrea.err")
        errorProducido = Nothing
        File.WriteAllLines("Ent_Control.csv", {"Num_Masas;2", "Num_Meses;1"})
        Assert.Equal(1S, Lectura_Control())
        Assert.Equal(1S, Comprueba_Arch_Ppales())

        Entradas({"A;B;0;1;0;1000;0", "B;MAR;1;1;0;0;0"}, {"m1;1;1;"})
        File.WriteAllLines("Ent_Aporta.csv", {"Fecha;B;A;", "m1;1;1;"})
        Lectura_Control()
        Inicilizacion()
        Lectura_Masas()
        Comprueba_Arch_Ppales()
        Assert.Equal(1S, Lectura_Cabecera_Aport())
        Assert.Equal("Error en el orden de las masas del archivo de aportaciones", errorProducido)
        sr_q.Close()

        ' Missing optional files are each logged and switched off, and the run goes on.
        Entradas({"R;MAR;0;1;0;1000;0"}, {"m1;1;"}, "1;1;0;0;0")
        Lectura_Control()
        Assert.Equal(0S, Comprueba_Arch_Secund())
        Assert.Equal(0, Op_Dem)
        Assert.False(Op_Qeco)
        ' A result file held open by another program stops the run.
        LecturaContaminantes()
        Using bloqueo As New FileStream("Sal_Caudales.csv", FileMode.Create, FileAccess.Write, FileShare.None)
            Assert.Equal(1S, CreaArchResultados())
        End Using
        sw_errores.Close()
        Dim log = File.ReadAllLines("Sal_rrea.err")
        Assert.Contains("Falta la etiqueta Max_ORden en el archivo Ent_Control.csv", log)
        Assert.Contains("No se encuentra el archivo Ent_Aporta.csv", log)
    End Sub

End Class
