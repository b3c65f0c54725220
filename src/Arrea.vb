' Runs a monthly water-quality simulation over a network of water bodies. It reads
' semicolon-separated input tables and writes monthly flows, concentrations, ecological-flow
' deficits and failure percentages to CSV files. Main opens the error log and calls Simulacion,
' which reads the control counts, sizes the shared arrays, opens the result files, reads body data
' and optional tables, and then loops month by month. Each month every body receives its local
' inflow and load, and bodies are solved in rising flow order so each one adds the outflow and
' outgoing load of the bodies draining into it before Calcula_MAsa works out its own. All state
' lives in module-level fields, so the readers must run in the order Simulacion calls them, and
' any step returning above zero leads to Fin_Programa, which ends the process.
Imports System.IO
Imports System.Collections.Generic

Module Arrea

    ''' <summary>
    ''' Count of water bodies from the Num_Masas key; it sizes M and every per-body array, all of
    ''' which are used from index 1 upward.
    ''' </summary>
    Public Num_masas As Int64
    ''' <summary>
    ''' Highest flow order solved in the monthly loop; a body whose OrdenFlujo is above this value
    ''' is never passed to Calcula_MAsa.
    ''' </summary>
    Public Num_ord As Int64
    ''' <summary>
    ''' Set by Lectura_Cabecera_Qobs as the header field count minus two.
    ''' </summary>
    Public Num_q_obs As Int64
    ''' <summary>
    ''' Set by Lectura_Cabecera_Vobs as the header field count minus two.
    ''' </summary>
    Public Num_V_obs As Int64
    ''' <summary>
    ''' Written to Sal_rrea.err by Fin_Programa; while unset the run is logged as ending normally.
    ''' Some readers set it but still return 0, so the run continues and the message only appears at
    ''' the end.
    ''' </summary>
    Public errorProducido As String
    Public i_mes As Int64      '--Indice de mes
    ''' <summary>
    ''' Also the denominator when Escribe_Res_Porc_Fallos turns failure counts into percentages.
    ''' </summary>
    Public Num_mes_sim As Int64      '--Número de meses a simular

    'Tablas de resultados
    Public M() As Masas
    ''' <summary>
    ''' Per-contaminant arrays run from 1 to NumTotCont, while Porc_Fallos has one extra slot for
    ''' the zero-flow counter.
    ''' </summary>
    Public NumTotCont As Int64   '--Número total de contaminantes a simular en rrea
    ''' <summary>
    ''' 1 reads a fixed 12-month demand table once, 2 reads one demand line per simulated month, and
    ''' any other value leaves demand at zero. Comprueba_Arch_Secund turns 1 into 0 when
    ''' Ent_Demandas.csv is missing.
    ''' </summary>
    Public Op_Dem As Integer '--Indica si hay demandas y si estas son o no variables a lo largo del año
    ''' <summary>
    ''' When true, ecological flows are read, deficits are computed in Calcula_MAsa and
    ''' Sal_Def_Eco.csv is written. It is cleared if Ent_Qeco.csv is missing.
    ''' </summary>
    Public Op_Qeco As Boolean  '--Indica si se calculan deficits respecto a caudal ecológico
    ''' <summary>
    ''' Without a temperature file Tagua keeps its default of 20, so the temperature factor applied
    ''' to K20 is 1.
    ''' </summary>
    Public Op_Tagua As Boolean '--Indica si hay que leer un archivo de temperaturas del agua variables mensualmente
    ''' <summary>
    ''' When true, observed flows replace the computed outflow of the bodies they map to.
    ''' </summary>
    Public Op_Qobs As Boolean '--Indica si hay que leer un archivo de caudales observados
    ''' <summary>
    ''' When true, observed volumes overwrite Volumen of their bodies each month before the
    ''' reservoir step.
    ''' </summary>
    Public Op_Vobs As Boolean '--Indica si hay que leer un archivo de volúmenes observados
    ''' <summary>
    ''' The header line decides the value, and Lectura_Lin_Qobs then splits each data line on tabs
    ''' for 2 or on semicolons for 1.
    ''' </summary>
    Public TipoarchQobs As Int64 '<--Archivo entrada 1->.inp por defecto 2->exportación "promedios mensuales" de SAIH
    Public TipoarchVobs As Int64 '<--Archivo entrada 1->.inp por defecto 2->exportación "promedios mensuales" de SAIH
    ''' <summary>
    ''' Set only when Ent_FM.csv exists; then each month the inflowing load of the last contaminant
    ''' is multiplied by FM(body, simulated month).
    ''' </summary>
    Public OP_FM As Boolean

    ''' <summary>
    ''' Opened first in Main so every later step can log to it; Fin_Programa closes it.
    ''' </summary>
    Public sw_errores As StreamWriter      '--Archivo para informes de errores Sal_rrea.err
    Public sw_Q As StreamWriter           '--Archivos que guarda los resultados en Hm3 acumulados Sal_Caudales.csv 
    Public sw_defqeco As StreamWriter      '--Archivo con los porcentajes mensuales de cumplimiento Sal_Def_Eco.csv
    ''' <summary>
    ''' Sized in LecturaContaminantes and filled in CreaArchResultados, so the contaminant file must
    ''' be read before the result files are opened.
    ''' </summary>
    Public sw_res() As StreamWriter            '--Archivos con los resultados  (uno por contaminante)
    Public sw_fallos As StreamWriter      '--Archivos con resultado porcentaje fallos Sal_Porc_Fallos.csv  
    ''' <summary>
    ''' Opened in Lectura_Demandas for mode 1, where it is read and closed at once, or in
    ''' Lectura_Cabecera_Dem_var for mode 2, where it stays open for one line per month.
    ''' </summary>
    Public sr_d As StreamReader          '--Archivo con Demandas variables mensualmente(Op_Dem=2)  Ent_Demandas.csv
    ''' <summary>
    ''' Opened in Comprueba_Arch_Ppales and kept open. The header is consumed by
    ''' Lectura_Cabecera_Aport and one line per month by Lectura_Linea_Caudales, so the file needs
    ''' at least Num_mes_sim data lines.
    ''' </summary>
    Public sr_q As StreamReader          '--Archivo con aportaciones  Ent_aporta.csv
    Public sr_qobs As StreamReader        '--Archivo con aportaciones observadas Ent_Qobs.csv
    Public sr_Tagua As StreamReader      '--Archivo con las temperaturas del agua (leido si Op_Tagua=true) Ent_Temp.csv
    Public sr_vobs As StreamReader       '--Archivo con volúmenes observados Ent_Vobs.csv

    ''' <summary>
    ''' Entry point: it opens the log, runs Simulacion and finishes through Fin_Programa. Because
    ''' Fin_Programa ends the process with End, nothing after a call that reaches it is executed.
    ''' </summary>
    Sub Main()

        'INICIALIZACIÓN, ETAPA 0: ANTES DE ENTRAR VARIABLES Y CALCULOS
        '--Creacion del arcivo errores y lectura de archivos de control---------------
        Codigo_Error = ""
        sw_errores = New StreamWriter("Sal_rrea.err")
        sw_errores.WriteLine("--------------------------------")
        sw_errores.WriteLine("Inicio del proceso: " + System.DateTime.Now.ToString())

        'para controlar que la licencia no ha caducado
        If Now > "1/1/2023" Then
            ' Fin_Programa writes this message and stops the process, so Simulacion is never
            ' reached on this path.
            errorProducido = "Licencia caducada"
            sw_errores.WriteLine("Licencia Caducada")
            Fin_Programa()
        End If

        Simulacion()
        Fin_Programa()

    End Sub

    ''' <summary>
    ''' The reading order matters. Lectura_Control gives the counts that size everything,
    ''' LecturaContaminantes sizes sw_res before CreaArchResultados opens it, and Inicilizacion
    ''' allocates M before Lectura_Masas fills it and before any header check compares codes.
    ''' </summary>
    Sub Simulacion()

        Dim i_cont, i_mas, i_ord As Int64                 '--Índices de bucles FOR
        Dim i_mes_ag As Int64                   '--Índice que apunta al mes de calculo (para saber que mes es en FOR)

        ' Each check calls Fin_Programa on failure, which terminates the process, so no later step
        ' runs after a failed one.
        If Lectura_Control() > 0 Then Fin_Programa()    '--Lectura archivo control Ent_control.csv

        If Comprueba_Arch_Ppales() > 0 Then Fin_Programa() '--Comprobar archivos necesarios 

        If Comprueba_Arch_Secund() > 0 Then Fin_Programa()      '--Comprobar archivos opcionales

        If LecturaContaminantes() > 0 Then Fin_Programa()  '--Leer archivo Ent_Contaminantes.csv

        ' Sets Tagua to 20 and Qeco and Dem to zero, so optional tables that are never read leave
        ' neutral values.
        Inicilizacion()                     '--Dimencionar variables NumContam y num masas

        If CreaArchResultados() > 0 Then Fin_Programa()     '--Crea archivos salida y cabereceras

        If Lectura_Masas() > 0 Then Fin_Programa()        '--Lectura archivo de masas Ent_masas.csv
        'Leemos las demandas si no son variables 
        If Op_Dem = 1 Then
            If Lectura_Demandas() > 0 Then Fin_Programa()
            'Leemos demandas variables (si existe archivo correspondiente)
        ElseIf Op_Dem = 2 Then
            If Lectura_Cabecera_Dem_var() > 0 Then Fin_Programa()
        End If

        'Lectura de caudales ecológicos si es necesario
        If Op_Qeco = True Then
            If Lectura_Qeco() > 0 Then Fin_Programa()
        End If

        'Lectura de Temperaturas del agua si es necesario
        If Op_Tagua = True Then
            If Lectura_Tagua() > 0 Then Fin_Programa()
        End If

        'Lectura de cabecera de Archivo observados si es necesario
        If Op_Qobs = True Then
            If Lectura_Cabecera_Qobs() > 0 Then Fin_Programa()
        End If

        'Lectura de cabecera de Archivo de Volúmenes observados si es necesario
        If Op_Vobs = True Then
            If Lectura_Cabecera_Vobs() > 0 Then Fin_Programa()
        End If

        OP_FM = False
        If File.Exists("Ent_FM.csv") Then
            OP_FM = True
            ' FM uses the simulated month as its second index, up to Num_mes_sim, unlike Dem, Qeco
            ' and Tagua, which use calendar months 1 to 12.
            ReDim FM(Num_masas, Num_mes_sim)
            If Lectura_FM() > 0 Then Fin_Programa()
        End If

        'Lectura de cabecera de archivo de aportaciones
        If Lectura_Cabecera_Aport() > 0 Then Fin_Programa()

        ' Runs after Lectura_Masas so the body codes are available as column titles.
        EscribeCabeceras_Resultados()    '--Crear las líneas de cabecera en los archivos de resultados


        'ETAPA CALCULO (Bucles de cálculo)
        'Limpiamos constantes de 1·orden en Ks20 (duplicaremos la constante si es un lago retomando la lógica de AOAT)
        'Convertimos las constantes de 2·orden de Kd20 de días a [horas]
        For i_mas = 1 To Num_masas
            For i_cont = 1 To NumTotCont
                ' The scaling runs once before the month loop, so K20 holds converted values from
                ' here on: for type 2 a value of 0.1 becomes 3, and for any other type 0.5 becomes
                ' 0.5/0.3/86.4, about 0.0193.
                If M(i_mas).TipoMas = 2 Then M(i_mas).K20(i_cont) = M(i_mas).K20(i_cont) * 30 ' <---'Se supone un caudal a  m3/s en m3/mes
                If M(i_mas).TipoMas <> 2 Then M(i_mas).K20(i_cont) = M(i_mas).K20(i_cont) / 0.3 / 86.4 ' <--- se supone velo
            Next i_cont
        Next i_mas

        ' Calendar month used to index Dem, Qeco and Tagua, while id_mes counts simulated months.
        i_mes_ag = 0
        '1- Bucle Iteraciones - Meses
        For id_mes As Int64 = 1 To Num_mes_sim
            i_mes_ag += 1
            ' Wraps after 12, so simulated month 13 uses the first row of each 12-month table
            ' again.
            If (i_mes_ag > 12) Then i_mes_ag = 1

            'Lee las aportaciones del mes
            If Lectura_Linea_Caudales() > 0 Then Fin_Programa()
            ' Demand, observed-flow and observed-volume lines are read every month in step with
            ' Ent_Aporta.csv, so each file needs one line per simulated month; a missing line ends
            ' the run.
            If Op_Dem = 2 Then
                If Lectura_Linea_Demandas_var() > 0 Then Fin_Programa()
            End If
            If Op_Qobs = True Then
                If Lectura_Lin_Qobs() > 0 Then Fin_Programa()
            End If
            If Op_Vobs = True Then
                If Lectura_Lin_Vobs() > 0 Then Fin_Programa()
            End If

            '2.1- Obtiene la carga entrante a partir de las aportaciones y calcula las constantes sin el término de lentitud.
            For i_mas = 1 To Num_masas
                ' Qentr is reset to the local value each month, so upstream contributions added
                ' later in the month never carry over into the next month.
                M(i_mas).Qentr = Q(i_mas)
                If Op_Dem = 1 Then
                    M(i_mas).Dem = Dem(i_mas, i_mes_ag)
                ElseIf Op_Dem = 2 Then
                    M(i_mas).Dem = DemVar(i_mas)
                End If
                M(i_mas).Qeco = Qeco(i_mas, i_mes_ag)

                For i_cont = 1 To NumTotCont
                    ' Loads start each month from the fixed Carga values of Ent_Masas.csv, so the
                    ' inflowing load does not depend on the local flow.
                    M(i_mas).M_ent(i_cont) = M(i_mas).Carga(i_cont)
                    ' Temperature correction: with K20 = 2, Tecta = 1.047 and water at 10 degrees,
                    ' K = 2 × 1.047^−10 ≈ 1.26; at 20 degrees K equals K20.
                    M(i_mas).K(i_cont) = M(i_mas).K20(i_cont) * (Tecta(i_cont) ^ (Tagua(i_mas, i_mes_ag) - 20))
                Next i_cont
                ' Only the last contaminant index is scaled, and the factor is taken by simulated
                ' month id_mes, not by calendar month.
                If OP_FM = True Then
                    M(i_mas).M_ent(NumTotCont) = M(i_mas).Carga(NumTotCont) * FM(i_mas, id_mes)
                End If
            Next i_mas

            'Ordenes 0   Son las masas que no tienen ninguna carga entrante, porque no son vertidos a otras masas
            For i_mas = 1 To Num_masas
                ' Order 0 bodies are solved first with only their own inflow; no upstream sum is
                ' done for them.
                If M(i_mas).OrdenFlujo = 0 Then

                    ' In the first simulated month a reservoir starts from the concentration of
                    ' its own inflow, M_ent/Qentr/1000. With no positive inflow, Co keeps the zero
                    ' set in Inicilizacion.
                    If M(i_mas).TipoMas = 2 And id_mes = 1 And M(i_mas).Qentr > 0 Then
                        For i_cont = 1 To NumTotCont
                            M(i_mas).Co(i_cont) = M(i_mas).M_ent(i_cont) / M(i_mas).Qentr / 1000
                        Next i_cont
                    End If

                    Calcula_MAsa(i_mas)
                End If
            Next i_mas

            'Ordenes From 1 to MaxOrden
            For i_ord = 1 To Num_ord
                ' A body should receive only from bodies of lower order. A source that is solved
                ' later in the month contributes the Qsal and M_sal it still holds from the
                ' previous month, or zero in the first month.
                For i_mas = 1 To Num_masas
                    'Buscamos las masas de orden 1
                    If M(i_mas).OrdenFlujo = i_ord Then
                        'Con cada masa de orden 1, Buscamos las masas que le vierten agua, para calcular su caudal de entrada
                        For i_mas2 = 1 To Num_masas
                            ' Sources are matched by code string, so a body can receive from
                            ' several sources, each adding its full outflow and load. A CodVierteA
                            ' that matches no code is never collected.
                            If M(i_mas2).CodVierteA = M(i_mas).CodMasa Then
                                M(i_mas).Qentr = M(i_mas).Qentr + M(i_mas2).Qsal
                                'Caso simplificado: No tiene en cuenta la demanda en el flujo entrante
                                For i_cont = 1 To NumTotCont
                                    M(i_mas).M_ent(i_cont) = M(i_mas).M_ent(i_cont) + M(i_mas2).M_sal(i_cont)
                                Next i_cont
                            End If
                        Next i_mas2
                        ' Same first-month start as for order 0, but here Qentr and M_ent already
                        ' include the upstream contributions.
                        If M(i_mas).TipoMas = 2 And id_mes = 1 And M(i_mas).Qentr > 0 Then
                            For i_cont = 1 To NumTotCont
                                M(i_mas).Co(i_cont) = M(i_mas).M_ent(i_cont) / M(i_mas).Qentr / 1000
                            Next i_cont
                        End If
                        Calcula_MAsa(i_mas)
                    End If
                Next i_mas
            Next i_ord
            'Escribe Resultados Mes
            Escribe_Resultados(i_mes_ag)    '--Escribir resultados del mes
        Next id_mes

        ' Runs once after all months, using the counters accumulated by Calcula_MAsa.
        Escribe_Res_Porc_Fallos()

    End Sub

    ''' <summary>
    ''' Computes outflow, deficit, outgoing load and failure counters for one body from the Qentr,
    ''' Dem, Qeco, M_ent and K values that Simulacion has just set. It also rescales M_ent in place,
    ''' so after the call M_ent holds only the share of the load that leaves with the outflow.
    ''' </summary>
    Public Sub Calcula_MAsa(i_masa As Int64)
        Dim i_cont As Int64
        Dim trobado As Boolean = False
        Dim conc As Double

        ' Reset on every call so Def stays zero when Qeco is not positive.
        M(i_masa).Def = 0

        ' If several observed series map to the same body, the last one in column order wins.
        If Op_Qobs = True Then
            For j = 1 To Num_q_obs
                If LocQobs(j) = i_masa Then
                    M(i_masa).Qsal = Qobs(j)
                    trobado = True
                End If
            Next j
            If (trobado = True) Then
                If M(i_masa).Qentr > 0 Then
                    For i_cont = 1 To NumTotCont
                        ' Written as 1 − (Qentr − Qsal)/Qentr, which equals Qsal/Qentr: with Qentr
                        ' 10 and an observed Qsal of 6, every load is multiplied by 0.6.
                        M(i_masa).M_ent(i_cont) = M(i_masa).M_ent(i_cont) * (1 - ((M(i_masa).Qentr - M(i_masa).Qsal) / M(i_masa).Qentr))
                    Next i_cont
                End If
            End If
        End If

        ' Without an observation the outflow is inflow minus demand, never below zero.
        If trobado = False Then
            If M(i_masa).Qentr <= 0 Then
                ' With no inflow, a non-negative demand leaves the body dry and drops its loads. A
                ' negative demand adds flow: Qentr 0 and Dem −2 give Qsal 2, and the loads are
                ' kept.
                If (M(i_masa).Dem >= 0) Then
                    M(i_masa).Qsal = 0
                    For i_cont = 1 To NumTotCont
                        M(i_masa).M_ent(i_cont) = 0
                    Next i_cont
                Else
                    M(i_masa).Qsal = Math.Max(0, M(i_masa).Qentr - M(i_masa).Dem)
                    If M(i_masa).Qsal = 0 Then
                        For i_cont = 1 To NumTotCont
                            M(i_masa).M_ent(i_cont) = 0
                        Next i_cont
                    End If
                End If
            ElseIf M(i_masa).Dem >= M(i_masa).Qentr Then
                ' A demand that takes all the inflow leaves no outflow and no load.
                M(i_masa).Qsal = 0
                For i_cont = 1 To NumTotCont
                    M(i_masa).M_ent(i_cont) = 0
                Next i_cont
            Else
                ' For example, Qentr 10 and Dem 3 give Qsal 7, and each load keeps 1 − 3/10 = 0.7
                ' of its value.
                M(i_masa).Qsal = M(i_masa).Qentr - M(i_masa).Dem

                For i_cont = 1 To NumTotCont
                    M(i_masa).M_ent(i_cont) = M(i_masa).M_ent(i_cont) * (1 - (M(i_masa).Dem / M(i_masa).Qentr))
                Next i_cont

                ' A negative local value cuts the load in proportion. With Q(i_masa) = −2 and
                ' Qentr 8 the factor is 1 + (−2)/(8 + 2) = 0.8, the share of the inflow that
                ' remains before the negative value was added.
                If Q(i_masa) < 0 Then
                    'Caso de trasvases: introducimos masa negativa.
                    For i_cont = 1 To NumTotCont
                        M(i_masa).M_ent(i_cont) = M(i_masa).M_ent(i_cont) * (1 + (Q(i_masa) / (M(i_masa).Qentr - Q(i_masa))))
                    Next i_cont
                End If
            End If
        End If

        If M(i_masa).Qeco > 0 Then
            If M(i_masa).Qsal < M(i_masa).Qeco Then
                ' For example, Qeco 5 and Qsal 3 give Def 2, which Escribe_Resultados reports as
                ' 40 percent.
                M(i_masa).Def = M(i_masa).Qeco - M(i_masa).Qsal
            Else
                M(i_masa).Def = 0
            End If
        End If

        If Op_Vobs = True Then
            For j = 1 To Num_V_obs
                If LocVobs(j) = i_masa Then
                    ' The observed volume overwrites Volumen and stays as the body's volume in
                    ' later months until another observation replaces it.
                    M(i_masa).Volumen = Vobs(j)
                End If
            Next j
        End If


        'Calculamos la carga saliente para cada contaminante real
        If M(i_masa).TipoMas = 2 Then
            ' Each reservoir is treated as fully mixed over the month; the exponent C is the
            ' flushing rate Qentr/Volumen plus the decay K.
            For i_cont = 1 To NumTotCont
                ' A near-empty reservoir holds and releases no load, which also avoids dividing by
                ' Volumen further down.
                If M(i_masa).Volumen < 0.001 Then
                    M(i_masa).M_sal(i_cont) = 0
                    M(i_masa).M_emb(i_cont) = 0

                ElseIf M(i_masa).K(i_cont) = 0 And M(i_masa).Qsal = 0 Then
                    ' With no decay and no outflow, the whole inflowing load is both stored and
                    ' passed on.
                    M(i_masa).M_sal(i_cont) = M(i_masa).M_ent(i_cont)
                    M(i_masa).M_emb(i_cont) = M(i_masa).M_ent(i_cont)
                Else
                    Dim C As Double = M(i_masa).Qentr / M(i_masa).Volumen + M(i_masa).K(i_cont)
                    ' Example: Qentr 10, Volumen 100 and K 0.1 give C = 0.2; with Co 1 and M_ent
                    ' 5000, conc = 1×0.819 + (5000/0.2/100/1000)×0.181 ≈ 0.864. The stored mass
                    ' uses Volumen, the outgoing load uses Qsal, and Co carries the result into
                    ' the next month.
                    conc = M(i_masa).Co(i_cont) * Math.Exp(-C) + (M(i_masa).M_ent(i_cont) / C / M(i_masa).Volumen / 1000) * (1 - Math.Exp(-C))
                    M(i_masa).M_emb(i_cont) = conc * M(i_masa).Volumen * 1000
                    M(i_masa).M_sal(i_cont) = conc * M(i_masa).Qsal * 1000
                    M(i_masa).Co(i_cont) = conc
                End If

            Next i_cont

            'zona  Rios
        Else
            For i_cont = 1 To NumTotCont
                ' First-order decay along the reach: K 0.02 and longitud 50 keep exp(−1) ≈ 0.37 of
                ' the load. Only type 2 takes the reservoir branch, while Lectura_Masas stores
                ' column 4 as a length only for type 1.
                M(i_masa).M_sal(i_cont) = M(i_masa).M_ent(i_cont) * Math.Exp(-1 * M(i_masa).K(i_cont) * M(i_masa).longitud)
            Next i_cont
        End If

        ' Each month a contaminant exceeds its threshold adds one to its counter. Reservoirs are
        ' judged on stored concentration and other bodies on outflow concentration.
        For i_cont = 1 To NumTotCont
            If M(i_masa).TipoMas = 2 Then
                conc = M(i_masa).M_emb(i_cont) / (M(i_masa).Volumen * 1000)
            Else
                ' With Qsal 0 this divides by zero, giving infinity for a positive load or NaN for
                ' a zero load. NaN compares false, so a month with zero flow and zero load is not
                ' counted for that contaminant.
                conc = M(i_masa).M_sal(i_cont) / (M(i_masa).Qsal * 1000)  'conc = mg/l
            End If

            If conc > Umbrales(i_cont) Then
                M(i_masa).Porc_Fallos(i_cont) = M(i_masa).Porc_Fallos(i_cont) + 1
            End If
        Next i_cont

        ' Slot NumTotCont + 1 counts months with practically no outflow and becomes the last
        ' column of Sal_Porc_Fallos.csv.
        If M(i_masa).Qsal < 0.001 Then
            M(i_masa).Porc_Fallos(NumTotCont + 1) = M(i_masa).Porc_Fallos(NumTotCont + 1) + 1
        End If

    End Sub

    ''' <summary>
    ''' Shared exit for normal and failed runs: it logs the end state, closes the streams and calls
    ''' End to stop the process.
    ''' </summary>
    Public Sub Fin_Programa()

        'Cerrar archivos abiertos
        If errorProducido = "" Then
            sw_errores.WriteLine("Fin del proceso: " + System.DateTime.Now.ToString())
        Else
            sw_errores.WriteLine(errorProducido)
            sw_errores.WriteLine("Fin del proceso con errores")
        End If

        ' Each close has its own Try with an empty Catch, so a stream that was never opened does
        ' not prevent the others from closing.
        Try
            sw_errores.Close()
        Catch
        End Try
        Try
            sw_Q.Close()
        Catch
        End Try
        Try
            sw_fallos.Close()
        Catch
        End Try
        ' Optional streams are closed only when their option is on.
        If Op_Qeco = True Then
            Try
                sw_defqeco.Close()
            Catch
            End Try
        End If
        If Op_Dem = 2 Then
            Try
                sr_d.Close()
            Catch
            End Try
        End If

        ' If the run stops before LecturaContaminantes, sw_res has not been created, and the
        ' failing access is caught inside the Try.
        For i_cont As Int64 = 1 To NumTotCont
            Try
                sw_res(i_cont).Close()
            Catch
            End Try
        Next

        Try
            sr_q.Close()
        Catch
        End Try
        If Op_Qobs = True Then
            Try
                sr_qobs.Close()
            Catch
            End Try
        End If

        If Op_Vobs = True Then
            Try
                sr_vobs.Close()
            Catch
            End Try
        End If
        If Op_Tagua = True Then
            Try
                sr_Tagua.Close()
            Catch
            End Try
        End If
        End

    End Sub

    ''' <summary>
    ''' Reads Ent_Control.csv as key;value lines into a dictionary, stopping at the first empty line
    ''' or at end of file, then requires all nine keys. Values are converted to Double and rounded
    ''' with Math.Round, which rounds halves to even (2.5 gives 2). Options stored in Boolean fields
    ''' become true for any non-zero result.
    ''' </summary>
    Function Lectura_Control() As Int16
        Dim filename As String = "Ent_Control.csv"
        Dim sr As StreamReader
        Dim dict As New Dictionary(Of String, Double)

        Try
            sr = New StreamReader(filename)
        Catch ex As Exception
            sw_errores.WriteLine("Error en la lectura del archivo Ent_Control.inp")
            errorProducido = "Errores en archivos de entrada"
            Lectura_Control = 1
            Exit Function
        End Try

        Dim linea As String = "*"
        linea = sr.ReadLine
        While linea <> vbNullString
            Dim words As String() = linea.Split(";"c)
            ' A repeated key makes Dictionary.Add throw, and that exception is not caught here.
            dict.Add(words(0), words(1))
            linea = sr.ReadLine
        End While
        sr.Close()

        Dim number As Double

        If dict.TryGetValue("Num_Masas", number) Then
            Num_masas = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Num_Masas en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Num_Meses", number) Then
            Num_mes_sim = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Num_Meses en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Max_Orden", number) Then
            Num_ord = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Max_ORden en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Num_Cont", number) Then
            NumTotCont = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Num_Cont en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Op_Demandas", number) Then
            Op_Dem = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Op_Demandas en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Op_Qeco", number) Then
            Op_Qeco = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Op_Qeco en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Op_Temp", number) Then
            Op_Tagua = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Op_Temp en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Op_Qobs", number) Then
            Op_Qobs = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Op_Qobs en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        If dict.TryGetValue("Op_Vobs", number) Then
            Op_Vobs = Math.Round(number)
        Else
            sw_errores.WriteLine("Falta la etiqueta Op_Vobs en el archivo Ent_Control.csv")
            Lectura_Control = 1
            Exit Function
        End If

        ' Non-positive counts only set the message; the function still returns 0.
        If (Num_masas < 1 Or Num_mes_sim < 1 Or NumTotCont < 1) Then
            errorProducido = "Error en el archivo de control: número de masas, meses o contaminantes. Revise valores y/o etiquetas"
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Opens Ent_Aporta.csv into sr_q for the whole run. Ent_Masas.csv is only checked for
    ''' existence here and is opened later by Lectura_Masas.
    ''' </summary>
    Function Comprueba_Arch_Ppales() As Int16
        If File.Exists("Ent_Aporta.csv") = True Then
            sr_q = New StreamReader("Ent_Aporta.csv")
        Else
            sw_errores.WriteLine("No se encuentra el archivo Ent_Aporta.csv")
            errorProducido = "Ent_Aporta.csv"
            Comprueba_Arch_Ppales = 1
            Exit Function
        End If

        If File.Exists("Ent_Masas.csv") = False Then
            sw_errores.WriteLine("No se encuentra el archivo Ent_Masas.csv")
            errorProducido = "Errores en archivos de entrada"
            Comprueba_Arch_Ppales = 1
        Else
            Comprueba_Arch_Ppales = 0
        End If
    End Function

    ''' <summary>
    ''' A missing optional file does not stop the run: the matching option is switched off and a
    ''' note is logged, so later steps skip that table.
    ''' </summary>
    Function Comprueba_Arch_Secund() As Int16
        'Comprobacion de archivos secundarios en caso de que sea necesario
        If File.Exists("Ent_Demandas.csv") = False AndAlso Op_Dem = 1 Then
            sw_errores.WriteLine("No se encuentra el archivo Ent_Demandas.csv")
            sw_errores.WriteLine("Se asumen demandas nulas")
            Op_Dem = 0
        End If
        If File.Exists("Ent_Qeco.csv") = False AndAlso Op_Qeco = True Then
            sw_errores.WriteLine("No se encuentra el archivo Ent_Qeco.csv")
            sw_errores.WriteLine("Se asumen caudales ecológicos cero")
            Op_Qeco = False
        End If
        If File.Exists("Ent_Temp.csv") = False AndAlso Op_Tagua = True Then
            sw_errores.WriteLine("No se encuentra el archivo Ent_Tagua.csv")
            sw_errores.WriteLine("Simulación sin datos de temperatur del agua")
            Op_Tagua = False
        End If
        If File.Exists("Ent_Qobs.csv") = False AndAlso Op_Qobs = True Then
            sw_errores.WriteLine("No se encuentra el archivo Ent_Qobs.inp")
            sw_errores.WriteLine("Simulación sin datos de caudales observados")
            Op_Qobs = False
        End If
        Comprueba_Arch_Secund = 0
    End Function

    ''' <summary>
    ''' Reads five rows of Ent_Contaminantes.csv, ignoring column 0 and taking columns 1 to
    ''' NumTotCont: names, result file names, Tecta, Umbrales and Natural. It also sizes sw_res and
    ''' the per-contaminant arrays, so NumTotCont must already be known.
    ''' </summary>
    Function LecturaContaminantes() As Int16
        Dim filename As String = "Ent_Contaminantes.csv"

        Dim sTemp As String()
        Dim sr As StreamReader
        Dim i_clin As Int64, linea As String

        Try
            sr = New StreamReader(filename)
        Catch ex As Exception
            sw_errores.WriteLine("Error en la lectura del archivo Ent_Contaminantes.csv")
            errorProducido = "Errores en archivos de entrada"
            LecturaContaminantes = 1
            Exit Function
        End Try

        linea = "*"

        'Leemos los datos fijos de contaminantes
        ReDim sw_res(NumTotCont)
        ReDim nom_contam(NumTotCont)
        ReDim nom_arch_res(NumTotCont)
        ReDim Tecta(NumTotCont)
        ReDim Umbrales(NumTotCont)
        ReDim Natural(NumTotCont)

        linea = sr.ReadLine

        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            For i_clin = 1 To NumTotCont
                nom_contam(i_clin) = Trim(sTemp(i_clin))
            Next
        End If

        linea = sr.ReadLine

        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            For i_clin = 1 To NumTotCont
                nom_arch_res(i_clin) = Trim(sTemp(i_clin))
            Next
        End If

        linea = sr.ReadLine

        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            For i_clin = 1 To NumTotCont
                Tecta(i_clin) = sTemp(i_clin)
            Next
        End If

        linea = sr.ReadLine

        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            For i_clin = 1 To NumTotCont
                Umbrales(i_clin) = sTemp(i_clin)
            Next
        End If

        linea = sr.ReadLine

        ' Without a fifth row the floor concentrations are zero, so the Math.Max in
        ' Escribe_Resultados changes nothing.
        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            For i_clin = 1 To NumTotCont
                Natural(i_clin) = sTemp(i_clin)
            Next
        Else
            For i_clin = 1 To NumTotCont
                Natural(i_clin) = 0
            Next
        End If

        sr.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Allocates the per-body arrays and, for every body, the per-contaminant arrays; Porc_Fallos
    ''' gets one extra slot for the zero-flow counter.
    ''' </summary>
    Sub Inicilizacion()
        '--Dimensionamiento de variables de masas--
        ReDim M(Num_masas)
        ReDim Q(Num_masas)
        ReDim Qeco(Num_masas, 12)
        ReDim Dem(Num_masas, 12)
        ReDim DemVar(Num_masas)
        ReDim Tagua(Num_masas, 12)


        For i_mas = 1 To Num_masas
            ReDim M(i_mas).K(NumTotCont)
            ReDim M(i_mas).Carga(NumTotCont)
            ReDim M(i_mas).M_ent(NumTotCont)
            ReDim M(i_mas).M_sal(NumTotCont)
            ReDim M(i_mas).M_emb(NumTotCont)
            ReDim M(i_mas).K20(NumTotCont)
            ReDim M(i_mas).Porc_Fallos(NumTotCont + 1)
            ReDim M(i_mas).Co(NumTotCont)
        Next

        '--Inicializacion a cero de las masas--
        For i_mas = 1 To Num_masas
            For i_meses = 1 To 12
                Qeco(i_mas, i_meses) = 0.0#
                Dem(i_mas, i_meses) = 0.0#
                ' The default of 20 makes Tecta^(Tagua − 20) equal 1, so K equals K20 wherever no
                ' temperature is read.
                Tagua(i_mas, i_meses) = 20.0#
            Next i_meses
        Next

        For i_mas = 1 To Num_masas
            For i_cont = 1 To NumTotCont
                M(i_mas).Co(i_cont) = 0
            Next i_cont
        Next i_mas

    End Sub

    ''' <summary>
    ''' A result file that cannot be opened is logged, sets errorProducido and returns 1.
    ''' </summary>
    Function CreaArchResultados() As Int16
        ' Files are opened in a fixed order, and the first failure returns 1 while the writers
        ' already opened stay open for Fin_Programa to close.
        Try
            sw_Q = New StreamWriter("Sal_Caudales.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Archivo de resultados Sal_Caudales.csv está en uso/abierto. Debe cerrarse antes de volver a lanzar el proceso.")
            errorProducido = "Fallos en acceso escritura archivos"
            CreaArchResultados = 1
            Exit Function
        End Try

        Try
            sw_fallos = New StreamWriter("Sal_Porc_Fallos.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Archivo de resultados Porc_Fallos.csv está en uso/abierto. Debe cerrarse antes de volver a lanzar el proceso.")
            errorProducido = "Fallos en acceso escritura archivos"
            CreaArchResultados = 1
            Exit Function
        End Try

        If Op_Qeco = True Then
            Try
                sw_defqeco = New StreamWriter("Sal_Def_Eco.csv")
            Catch ex As Exception
                sw_errores.WriteLine("Archivo de resultados Sal_Def_Eco.csv está en uso/abierto. Debe cerrarse antes de volver a lanzar el proceso.")
                errorProducido = "Fallos en acceso escritura archivos"
                CreaArchResultados = 1
                Exit Function
            End Try
        End If
        ' Each contaminant writes to the name taken from row two of Ent_Contaminantes.csv, so two
        ' equal names make the second open fail while the first writer holds the file.
        For i_cont = 1 To NumTotCont
            Try
                sw_res(i_cont) = New StreamWriter(nom_arch_res(i_cont))
            Catch ex As Exception
                sw_errores.WriteLine("Archivo de resultados " & nom_arch_res(i_cont) & " está en uso/abierto. Debe cerrarse antes de volver a lanzar el proceso.")
                errorProducido = "Fallos en acceso escritura archivos"
                CreaArchResultados = 1
                Exit Function
            End Try
        Next
        CreaArchResultados = 0
    End Function

    ''' <summary>
    ''' Skips one header line, then reads one line per body in the order every other input file must
    ''' follow. With NumTotCont = 2 the columns are: 0 code, 1 code it drains to, 2 flow order, 3
    ''' type, 4 length or volume, 5–6 loads, 7–8 K20.
    ''' </summary>
    Function Lectura_Masas() As Int16
        Dim sr As StreamReader
        Dim linea As String
        Dim i_clin As Int64
        Dim sTemp As String()

        Try
            sr = New StreamReader("Ent_Masas.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Masas.csv.")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Masas = 1
            Exit Function
        End Try

        linea = ""
        linea = sr.ReadLine

        For i_clin = 1 To Num_masas
            linea = sr.ReadLine
            If linea IsNot Nothing Then
                sTemp = linea.Split(";")
                M(i_clin).CodMasa = Trim(sTemp(0))
                M(i_clin).CodVierteA = Trim(sTemp(1))
                M(i_clin).OrdenFlujo = CLng(sTemp(2))
                M(i_clin).TipoMas = CLng(sTemp(3))

                ' Only type 1 stores column 4 as a length; every other type stores it as Volumen.
                If M(i_clin).TipoMas = 1 Then
                    M(i_clin).longitud = sTemp(4)
                    M(i_clin).Volumen = 0
                Else
                    M(i_clin).Volumen = sTemp(4)
                    M(i_clin).longitud = 0
                End If
                For i_cont = 1 To NumTotCont
                    M(i_clin).Carga(i_cont) = sTemp(i_cont + 4)
                Next
                For i_cont = 1 To NumTotCont
                    M(i_clin).K20(i_cont) = sTemp(i_cont + NumTotCont + 4)
                Next
            End If 'Si hay linea
        Next 'Bucle de lectura de i_clin

        sr.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Header columns 1 to Num_masas of Ent_Aporta.csv must list the body codes in the same order
    ''' as Ent_Masas.csv, because every later data line is read by position.
    ''' </summary>
    Function Lectura_Cabecera_Aport() As Int16
        Dim sTemp As String()

        sTemp = sr_q.ReadLine.Split(";")
        For i_mas = 1 To Num_masas
            If M(i_mas).CodMasa <> sTemp(i_mas) Then
                errorProducido = "Error en el orden de las masas del archivo de aportaciones"
                Lectura_Cabecera_Aport = 1
                Exit Function
            End If
        Next

        Lectura_Cabecera_Aport = 0
    End Function

    ''' <summary>
    ''' Column 0 of the line becomes Fecha, which labels the rows of all result files, and columns 1
    ''' to Num_masas fill Q by position.
    ''' </summary>
    Function Lectura_Linea_Caudales() As Int16

        'FUNCION QUE LEE UAN LÍNEA DEL ARCHIVO DE CAUDALES Y PASA LOS DATOS

        Dim linea As String = ""
        Dim sTemp() As String

        'leemos las aportaciones--------------------------------------------------   
        linea = sr_q.ReadLine
        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            Fecha = sTemp(0)

            For i_mas = 1 To Num_masas
                Q(i_mas) = sTemp(i_mas)
            Next

        Else
            sw_errores.WriteLine("Error en la lectura de la línea de aportaciones")
            errorProducido = "Fallos en la información del archivo"
            Lectura_Linea_Caudales = 1
            Exit Function
        End If
        Lectura_Linea_Caudales = 0
    End Function

    ''' <summary>
    ''' Opens Ent_Demandas.csv for mode 2 and checks the order of its header. The reader stays open
    ''' so Lectura_Linea_Demandas_var can take one line per month.
    ''' </summary>
    Function Lectura_Cabecera_Dem_var() As Int16

        Dim sTemp() As String

        'leemos las Demandas--------------------------------------------------
        'DEMANDAS VAR. MENSUALMENTE-
        Try
            sr_d = New StreamReader("Ent_Demandas.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Demandas.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Cabecera_Dem_var = 1
            Exit Function
        End Try
        sTemp = sr_d.ReadLine.Split(";")
        For i_mas = 1 To Num_masas
            If M(i_mas).CodMasa <> sTemp(i_mas) Then
                errorProducido = "Error en el orden de las masas del archivo de demandas"
                Lectura_Cabecera_Dem_var = 1
                Exit Function
            End If
        Next

        Lectura_Cabecera_Dem_var = 0
    End Function

    ''' <summary>
    ''' Reads Ent_FM.csv: a header of body codes, then up to Num_mes_sim lines stored by simulated
    ''' month. Missing lines leave those FM entries unchanged.
    ''' </summary>
    Function Lectura_FM() As Int16

        Dim id_num_mes As Int64
        Dim linea As String = ""
        Dim sr As StreamReader
        Dim sTemp As String()

        Try
            sr = New StreamReader("Ent_FM.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_FM.csv.")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_FM = 1
            Exit Function
        End Try


        linea = ""
        linea = sr.ReadLine
        sTemp = linea.Split(";")
        For id_mas = 1 To Num_masas
            'Comprobacion si hay diferencia con la secuecia de masas entre este archivo y Ent_masas
            If M(id_mas).CodMasa <> sTemp(id_mas) Then
                ' A code mismatch only sets errorProducido; the function still returns 0 and reads
                ' values by position.
                errorProducido = "Error en el orden de las masas del archivo de Factor Multiplicador"
            End If
        Next
        For id_num_mes = 1 To Num_mes_sim
            linea = sr.ReadLine
            If linea IsNot Nothing Then
                sTemp = linea.Split(";")
                For id_mas = 1 To Num_masas
                    FM(id_mas, id_num_mes) = sTemp(id_mas)
                Next
            End If
        Next
        sr.Close()
        Lectura_FM = 0

    End Function

    ''' <summary>
    ''' Takes one line of Ent_Demandas.csv per simulated month into DemVar. It runs after
    ''' Lectura_Linea_Caudales, so its column 0 overwrites Fecha and labels the results in mode 2.
    ''' </summary>
    Function Lectura_Linea_Demandas_var() As Int16

        Dim linea As String = ""
        Dim sTemp() As String

        'leemos las Demandas--------------------------------------------------

        'Demandas variables mensualmenrw---------------------
        linea = sr_d.ReadLine
        If linea IsNot Nothing Then
            sTemp = linea.Split(";")
            Fecha = sTemp(0)
            For id_mas = 1 To Num_masas
                DemVar(id_mas) = sTemp(id_mas)
            Next
        Else
            sw_errores.WriteLine("Error en la lectura de la línea de demandas")
            errorProducido = "Fallos en la información del archivo"
            Lectura_Linea_Demandas_var = 1
            Exit Function
        End If

        Lectura_Linea_Demandas_var = 0
    End Function

    ''' <summary>
    ''' Mode 1: reads a header, then 12 lines, one per calendar month, into Dem(body, month) and
    ''' closes the reader at once; Simulacion picks the row with i_mes_ag.
    ''' </summary>
    Function Lectura_Demandas() As Int16

        Dim id_num_mes As Int64
        Dim linea As String = ""
        Dim sTemp() As String

        'leemos las Demandas--------------------------------------------------

        'Demandas variables mensualmenrw---------------------

        Try
            sr_d = New StreamReader("Ent_Demandas.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Demandas.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Demandas = 1
            Exit Function
        End Try


        linea = ""
        linea = sr_d.ReadLine
        sTemp = linea.Split(";")
        For id_mas = 1 To Num_masas
            'Comprobacion si hay diferencia con la secuecia de masas entre este archivo y Ent_masas
            If M(id_mas).CodMasa <> sTemp(id_mas) Then
                errorProducido = "Error en el orden de las masas del archivo de demandas"
            End If
        Next

        For id_num_mes = 1 To 12
            linea = sr_d.ReadLine
            If linea IsNot Nothing Then
                sTemp = linea.Split(";")
                For id_mas = 1 To Num_masas
                    Dem(id_mas, id_num_mes) = sTemp(id_mas)
                Next
            End If
        Next
        sr_d.Close()
        Lectura_Demandas = 0

    End Function

    ''' <summary>
    ''' Same layout as Lectura_Demandas, filling Qeco(body, month) for 12 calendar months. Without
    ''' an As clause it returns Object, and the caller's &gt; 0 test works on the boxed value.
    ''' </summary>
    Function Lectura_Qeco()
        'Lee archivo de Caudales ecológicos por masa y mes
        'SE LEE TODO EL ANO Y SE PUEDE HACER LECTURA-ESCRITURA 

        Dim id_num_mes As Int64
        Dim linea As String = ""
        Dim sr As StreamReader
        Dim sTemp() As String


        Try
            sr = New StreamReader("Ent_Qeco.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Qeco.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Qeco = 1
            Exit Function
        End Try

        linea = ""
        linea = sr.ReadLine
        sTemp = linea.Split(";")
        For id_mas = 1 To Num_masas
            'Comprobacion si hay diferencia con la secuecia de masas entre este archivo y Ent_masas
            If M(id_mas).CodMasa <> sTemp(id_mas) Then
                errorProducido = "Error en el orden de las masas del archivo de caudales ecológicos"
            End If
        Next

        For id_num_mes = 1 To 12
            linea = sr.ReadLine
            If linea IsNot Nothing Then
                sTemp = linea.Split(";")
                For id_mas = 1 To Num_masas
                    Qeco(id_mas, id_num_mes) = sTemp(id_mas)
                Next
            End If
        Next

        sr.Close()
        Lectura_Qeco = 0
    End Function
    ''' <summary>
    ''' Same 12-month layout, filling Tagua(body, month); any month without a line keeps the default
    ''' of 20.
    ''' </summary>
    Function Lectura_Tagua()
        'Lee archivo de Temperaturas del agua por masa y mes
        'SE LEE TODO EL ANO Y SE PUEDE HACER LECTURA-ESCRITURA 

        Dim id_num_mes As Int64
        Dim linea As String = ""
        Dim sr As StreamReader
        Dim sTemp() As String


        Try
            sr = New StreamReader("Ent_Temp.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Temp.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Tagua = 1
            Exit Function
        End Try

        linea = ""
        linea = sr.ReadLine
        sTemp = linea.Split(";")
        For id_mas = 1 To Num_masas
            'Comprobacion si hay diferencia con la secuecia de masas entre este archivo y Ent_masas
            If M(id_mas).CodMasa <> sTemp(id_mas) Then
                errorProducido = "Error en el orden de las masas del archivo de Temperaturas"
            End If
        Next

        For id_num_mes = 1 To 12
            linea = sr.ReadLine
            If linea IsNot Nothing Then
                sTemp = linea.Split(";")
                For id_mas = 1 To Num_masas
                    Tagua(id_mas, id_num_mes) = sTemp(id_mas)
                Next
            End If
        Next

        sr.Close()
        Lectura_Tagua = 0
    End Function

    ''' <summary>
    ''' Opens Ent_Qobs.csv, reads its header in either of two layouts and maps each series code to
    ''' the index of the body with the same code. The reader stays open for Lectura_Lin_Qobs.
    ''' </summary>
    Function Lectura_Cabecera_Qobs() As Int16
        Dim linea As String
        Dim sTemp() As String

        'leemos las aportaciones--------------------------------------------------
        'Aportaciones variables mensualmenrw---------------------
        Try
            sr_qobs = New StreamReader("Ent_Qobs.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Qobs.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Cabecera_Qobs = 1
            Exit Function
        End Try

        linea = ""
        linea = sr_qobs.ReadLine
        '<<CAMBIO DE FORMATO AUXILIAR
        If Trim(linea) = "<NUMEROSERIES>" Then
            ' In the tab layout the code row is the fifth line after the marker line.
            TipoarchQobs = 2
            For i_lin = 1 To 5
                linea = sr_qobs.ReadLine
            Next
            sTemp = linea.Split(vbTab)
        Else
            TipoarchQobs = 1
            sTemp = linea.Split(";")
        End If

        ' Two fields are not series: a header "Fecha;A;B;" splits into four fields, giving two
        ' series read from columns 1 and 2.
        Num_q_obs = sTemp.Count - 2
        ReDim CodQobs(Num_q_obs)
        ReDim LocQobs(Num_q_obs)
        ReDim Qobs(Num_q_obs)
        For i_num_qobs = 1 To Num_q_obs
            CodQobs(i_num_qobs) = Trim(sTemp(i_num_qobs))
            LocQobs(i_num_qobs) = 0
            ' Linear search in which the first body with the same code is used.
            For i_num_masas = 1 To Num_masas
                If CodQobs(i_num_qobs) = M(i_num_masas).CodMasa Then
                    LocQobs(i_num_qobs) = i_num_masas
                    Exit For
                End If
            Next
            ' An unknown code keeps LocQobs at 0, which never equals a body index, so that series
            ' is read but never applied. Only the last unknown code remains in the message.
            If LocQobs(i_num_qobs) = 0 Then errorProducido = "El siguiente código del archivo de observados no está en el arch aportaciones" + CodQobs(i_num_qobs)
        Next

        Lectura_Cabecera_Qobs = 0
    End Function

    ''' <summary>
    ''' Does the same as Lectura_Cabecera_Qobs for Ent_Vobs.csv, filling CodVobs, LocVobs and
    ''' TipoarchVobs and leaving sr_vobs open.
    ''' </summary>
    Function Lectura_Cabecera_Vobs() As Int16

        Dim linea As String = ""
        Dim sTemp() As String

        'leemos los volúmenes observados--------------------------------------------------
        Try
            sr_vobs = New StreamReader("Ent_Vobs.csv")
        Catch ex As Exception
            sw_errores.WriteLine("Error al leer el archivo Ent_Vobs.csv")
            errorProducido = "Fallos en acceso escritura archivos"
            Lectura_Cabecera_Vobs = 1
            Exit Function
        End Try

        linea = sr_vobs.ReadLine

        If Trim(linea) = "<NUMEROSERIES>" Then
            TipoarchVobs = 2
            For i_lin = 1 To 5
                linea = sr_vobs.ReadLine
            Next
            sTemp = linea.Split(vbTab)
        Else
            TipoarchVobs = 1
            sTemp = linea.Split(";")
        End If

        Num_V_obs = sTemp.Count - 2
        ReDim CodVobs(Num_V_obs)
        ReDim LocVobs(Num_V_obs)
        ReDim Vobs(Num_V_obs)
        For i_num_vobs = 1 To Num_V_obs
            CodVobs(i_num_vobs) = Trim(sTemp(i_num_vobs))
            LocVobs(i_num_vobs) = 0
            For i_num_masas = 1 To Num_masas
                If CodVobs(i_num_vobs) = M(i_num_masas).CodMasa Then
                    LocVobs(i_num_vobs) = i_num_masas
                    Exit For
                End If
            Next
            If LocVobs(i_num_vobs) = 0 Then errorProducido = "El siguiente código del archivo de observados no está en el arch aportaciones" + CodVobs(i_num_vobs)
        Next

        Lectura_Cabecera_Vobs = 0
    End Function

    ''' <summary>
    ''' Splits each line with the separator chosen from the header and stores values by series
    ''' position, skipping column 0.
    ''' </summary>
    Function Lectura_Lin_Qobs() As Int16

        Dim linea As String = ""
        Dim sTemp() As String

        'leemos los caudales observados--------------------------------------------------
        linea = sr_qobs.ReadLine
        If linea IsNot Nothing Then
            If TipoarchQobs = 1 Then
                sTemp = linea.Split(";")
            Else
                sTemp = linea.Split(vbTab)
            End If
            For id_Qobs = 1 To Num_q_obs
                Qobs(id_Qobs) = sTemp(id_Qobs)
            Next
        Else
            sw_errores.WriteLine("Error en la lectura de la línea de Qobs")
            errorProducido = "Fallos en la información del archivo"
            Lectura_Lin_Qobs = 1
            Exit Function
        End If

        Lectura_Lin_Qobs = 0
    End Function

    ''' <summary>
    ''' Same per-month step for volumes; the values reach the bodies only inside Calcula_MAsa,
    ''' through LocVobs.
    ''' </summary>
    Function Lectura_Lin_Vobs() As Int16

        Dim linea As String = ""
        Dim sTemp() As String

        'leemos los volúmenes observados--------------------------------------------------
        linea = sr_vobs.ReadLine
        If linea IsNot Nothing Then
            If TipoarchVobs = 1 Then
                sTemp = linea.Split(";")
            Else
                sTemp = linea.Split(vbTab)
            End If

            For id_Vobs = 1 To Num_V_obs
                Vobs(id_Vobs) = sTemp(id_Vobs)
            Next
        Else
            sw_errores.WriteLine("Error en la lectura de la línea de Vobs")
            errorProducido = "Fallos en la información del archivo"
            Lectura_Lin_Vobs = 1
            Exit Function
        End If

        Lectura_Lin_Vobs = 0
    End Function

    ''' <summary>
    ''' Writes the header row of each result file: Fecha followed by the body codes.
    ''' Sal_Porc_Fallos.csv instead gets one column per contaminant plus a final flow column that
    ''' matches the extra counter.
    ''' </summary>
    Sub EscribeCabeceras_Resultados()
        Dim i_num_cont As Int64
        Dim id_Cod_Mas As Int64
        Dim linea_mas As String = "Fecha;"
        Dim linea_av_fallo As String

        For id_Cod_Mas = 1 To Num_masas
            linea_mas += M(id_Cod_Mas).CodMasa + ";"
        Next
        sw_Q.WriteLine(linea_mas)

        If Op_Qeco = True Then
            sw_defqeco.WriteLine(linea_mas)
        End If

        'SE ESCRIBE LÍNEA CON TÍTULO DE MASA PARA LAS DIFERENTES CARGAS CONTANINANTES
        For i_num_cont = 1 To NumTotCont
            sw_res(i_num_cont).WriteLine(linea_mas)
        Next

        'SE COMIENZA LA LÍNEA PARA EL ARCHIVO DE FALLOS
        linea_av_fallo = "CodMAsas; "
        For i_num_cont = 1 To NumTotCont
            linea_av_fallo += "Contam_" & i_num_cont & "; "
        Next
        linea_av_fallo += "Caudal;"
        sw_fallos.WriteLine(linea_av_fallo)

    End Sub

    Sub Escribe_Resultados(i_mes_hid As Int64)

        'FUNCIÓN DE ESCRITURA DE LOS RESULTADOS
        Dim id_num_cont As Int64              'INDICE CORRESPONDIENTE A LOS DISTINTOS CONTAMINANTES
        Dim linea_g As String = ""
        Dim linea_d As String = ""
        ' One row string per contaminant, indexed 1 to NumTotCont, each written to its own file at
        ' the end.
        Dim linea_av_fallo(NumTotCont) As String
        Dim conc, porc_conc As Double  'variable auxiliar para guardar la concentración real de un contaminantes
        Dim id_Cod_Mas As Int64
        For id_num_cont = 1 To NumTotCont
            linea_av_fallo(id_num_cont) = Fecha & ";"
        Next
        linea_g = Fecha & ";"
        If Op_Qeco = True Then
            linea_d = Fecha & ";"
        End If
        ' PROCESO QUE VA MASA POR MASA ESCRIBIENDO LA INFORMACIÓN EN LOS DIFERETNTES ARCHIVOS---------------------
        For id_Cod_Mas = 1 To Num_masas
            ' A body with practically no outflow gets flow 0.00 and, instead of a concentration,
            ' 100.00 if some load still leaves it and 0.00 otherwise. Its deficit column shows 100
            ' whenever an ecological flow was required.
            If M(id_Cod_Mas).Qsal < 0.0001 Then
                'En todos los casos se indica si se ha producido fallo para completar los histogramas de fallo
                linea_g += "0.00;"
                'escribe linea para los hidrogramas
                For id_num_cont = 1 To NumTotCont
                    If M(id_Cod_Mas).M_sal(id_num_cont) < 0.00001 Then
                        linea_av_fallo(id_num_cont) = linea_av_fallo(id_num_cont) + "0.00;"
                    Else
                        linea_av_fallo(id_num_cont) = linea_av_fallo(id_num_cont) + "100.00;"
                    End If
                Next
                ''SE AÑADE FALLO DE QECO EN SU CASO-------------------------------------------
                If Op_Qeco = True Then
                    If M(id_Cod_Mas).Qeco < 0.00001 Then
                        linea_d += "0.0000;"
                    Else
                        linea_d += "100;"
                    End If
                End If

            Else
                '<<<<< CAMBIO FORMATOS DE SALIDA>>>>>
                linea_g = linea_g & Format(M(id_Cod_Mas).Qsal, "0.000000") + ";"
                For id_num_cont = 1 To NumTotCont
                    If M(id_Cod_Mas).TipoMas = 2 Then
                        conc = M(id_Cod_Mas).M_emb(id_num_cont) / M(id_Cod_Mas).Volumen / 1000
                        ' The reported concentration is never below the contaminant's Natural
                        ' value, so a computed 0.02 with Natural 0.05 is written as 0.05. The
                        ' failure counters in Calcula_MAsa use the value before this floor.
                        conc = Math.Max(conc, Natural(id_num_cont))
                    Else
                        conc = M(id_Cod_Mas).M_sal(id_num_cont) / M(id_Cod_Mas).Qsal / 1000
                        conc = Math.Max(conc, Natural(id_num_cont))
                    End If

                    linea_av_fallo(id_num_cont) = linea_av_fallo(id_num_cont) + Format(conc, "0.000000") + ";"
                Next


                ''SE AÑADE FALLO DE QECO EN SU CASO-------------------------------------------
                If Op_Qeco = True Then

                    If M(id_Cod_Mas).Qeco < 0.00001 Then
                        porc_conc = 0
                    Else
                        ' Deficit as a percentage of the required flow: Def 2 with Qeco 5 gives
                        ' 40.
                        porc_conc = (M(id_Cod_Mas).Def / M(id_Cod_Mas).Qeco) * 100
                    End If
                    linea_d += Format(porc_conc, "0.000000") + ";"
                End If
            End If

        Next

        '  ESCRITURA DE LOS RSULTADOS EN LOS ARCHIVOS CORRESPONDIENTES-----------------------------------------------
        sw_Q.WriteLine(linea_g)
        If Op_Qeco = True Then
            sw_defqeco.WriteLine(linea_d)
        End If

        For id_num_cont = 1 To NumTotCont
            sw_res(id_num_cont).WriteLine(linea_av_fallo(id_num_cont))
        Next

    End Sub
    ''' <summary>
    ''' Writes one row per body, with each counter multiplied by 100 and divided by Num_mes_sim: 6
    ''' failing months out of 24 give 25.00. The last column is the zero-flow count.
    ''' </summary>
    Sub Escribe_Res_Porc_Fallos()

        Dim linea_fallo As String = ""
        Dim id_Cod_Mas As Int64
        Dim id_num_cont As Int64

        For id_Cod_Mas = 1 To Num_masas
            linea_fallo = M(id_Cod_Mas).CodMasa & "; "
            For id_num_cont = 1 To NumTotCont + 1
                linea_fallo += Format((M(id_Cod_Mas).Porc_Fallos(id_num_cont) * 100 / Num_mes_sim), "0.00") + ";"
            Next
            sw_fallos.WriteLine(linea_fallo)
        Next

    End Sub


End Module
