' A test form whose buttons each run one XML or classification generation job against a MySQL
' database reached through ODBC, then report the outcome in a message box. Most handlers follow
' the same order: read the machine name into Maquina, set iModoTrabajo, open the connection into
' odbcMySQL, create a fresh DRANEVIK generator, choose a request string in Modelo, call
' Generar_Xml with an output code, drives and folders, and judge the Integer result together with
' the text left in DirXml. Maquina, iModoTrabajo, bdODBC, odbcMySQL and Unidad_Servidor are not
' declared in any handler, so their values persist from one click to the next. Many variables are
' assigned several times in a row, and only the last value reaches the call.
Imports DRANEVIK.DRANEVIK
Imports PELTEVEX.PELTEVEX

Public Class Form1
    ''' <summary>
    ''' Each handler that calls Generar_Xml first replaces this with a new DRANEVIK instance, so
    ''' every click uses a generator created in that click.
    ''' </summary>
    Dim GeneradorXml As DRANEVIK.DRANEVIK
    ''' <summary>
    ''' Assigned and used only in Button28_Click, where its classification run comes before the TX1
    ''' XML run.
    ''' </summary>
    Dim GeneradorClf As PELTEVEX.PELTEVEX
    ''' <summary>
    ''' Runs two Generar_Xml passes on one connection with the same request string, TPA first and
    ''' then TTV, both into the Infofutbol Flash and OnLine folders.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        ' The second assignment overwrites the first, so iModoTrabajo is 2 when the Select below
        ' runs; swapping these two lines is what selects the other branch.
        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        ' OpenDatabase returns the connection kept in odbcMySQL; the ODBCconnection object itself
        ' is dropped right after, and every generator call below is handed odbcMySQL.
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing


        Dim Modelo As String


        ' This Select only sets Unidad_Servidor, and both branches assign the same drive; the
        ' Generar_Xml calls below pass their drives as literal arguments.
        Select Case iModoTrabajo
            Case 1
                'que carpetas (qué unidad)
                Unidad_Servidor = "c:"

            Case 2


                Unidad_Servidor = "c:"
                ' If the drive were blank, the handler would stop here with a message, before any
                ' generator is created or called.
                If Trim(Unidad_Servidor) = "" Then
                    MsgBox("ERROR. No encuentra la unidad servidor")
                    Exit Sub
                End If


        End Select


        GeneradorXml = New DRANEVIK.DRANEVIK

      
        DirXml = ""

        Modelo = "COM=9999"



        ' A nonzero RetVal counts as failure here: the handler shows ERROR!! followed by DirXml
        ' and returns, so the TTV pass does not start.
        RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TPA", "C:", "c:", "\Infofutbol\Flash\", "c:", "\infofutbol\OnLine\", Modelo, DirXml)
        If RetVal <> 0 Then
            MsgBox("ERROR!!. " & DirXml)
            Exit Sub
        End If


        DirXml = ""

        Modelo = "COM=9999"



        ' TTV runs only after TPA succeeded, and DirXml was emptied just before, so the
        ' message reflects only the TTV run.
        RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TTV", "C:", "c:", "\Infofutbol\Flash\", "c:", "\Infofutbol\OnLine\", Modelo, DirXml)
        ' This handler clears the connection reference before showing the result; the next click
        ' opens a new connection regardless.
        odbcMySQL = Nothing

        ' Result rule used throughout this form: 0 with a DirXml that Trim reduces to nothing
        ' shows FIN, 0 with text shows that text, and any other value shows ERROR!! followed by
        ' the text.
        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Generates CMP output, writing under the Almacen CMP and OnLine folders for the competition
    ''' code in the last Modelo assignment.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        ' A connection is opened here and again a few lines below; the second OpenDatabase
        ' overwrites odbcMySQL, so the later one is the connection handed to Generar_Xml.
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Modelo As String
        DirXml = ""

        ' Each line replaces the one before, so only COM=73339 reaches Generar_Xml; to run another
        ' competition, its line must come last.
        Modelo = "COM=1160"
        Modelo = "COM=73048"
        Modelo = "COM=74519"
        Modelo = "COM=73099"
        Modelo = "COM=73339"


        ' Setting 2 again here fixes the branch below, whatever the lines above left in
        ' iModoTrabajo.
        iModoTrabajo = 2
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' The two calls differ only in the letter case of the first drive argument, C: against c:.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CMP", "C:", "C:", "\Almacen\CMP\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CMP", "c:", "C:", "\Almacen\CMP\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select



        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Same flow as Button1_Click but with output code CMJ and the Almacen Flash folder instead of
    ''' the CMP folder.
    ''' </summary>
    Private Sub Button21_Click(sender As Object, e As EventArgs) Handles Button21.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Modelo As String
        DirXml = ""

        ' Only the final assignment, COM=73099, is passed on.
        Modelo = "COM=1160"
        Modelo = "COM=73048"
        Modelo = "COM=74519"
        Modelo = "COM=73099"


        iModoTrabajo = 2
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' As in Button1_Click, the branches differ only in the case of the first drive letter.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CMJ", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CMJ", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select



        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Produces a classification with PELTEVEX and then a TX1 XML run, both from the same
    ''' connection, request string and folders.
    ''' </summary>
    Private Sub Button28_Click(sender As Object, e As EventArgs) Handles Button28.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Modelo As String
        DirXml = ""

        ''''Clasificaciones

        Modelo = "COM=15280"
        ' The string is built by appending; traced through, Modelo ends as
        ' COM=15280&XML=0&CLFFIN=1&JorIni=0&Fas=0&JorFin=0, and that one string goes to both
        ' generators.
        Modelo = Modelo & "&XML=0"
        Modelo = Modelo & "&CLFFIN=1"
        Modelo = Modelo & "&JorIni=0"
        Modelo = Modelo & "&Fas=0"
        Modelo = Modelo & "&JorFin=0"

        ' The connection is opened a second time here, and this later one overwrites odbcMySQL
        ' before either generator is called.
        iModoTrabajo = 2
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")


        bdODBC = Nothing

        ' Generar_Clasificacion takes no output-type code, unlike Generar_Xml; its other arguments
        ' follow the same drive, folder, request and text order.
        GeneradorClf = New PELTEVEX.PELTEVEX

        ' Both branches make the identical Generar_Clasificacion call, so the mode value does not
        ' affect this step.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorClf.Generar_Clasificacion(odbcMySQL, "c:", "c:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorClf.Generar_Clasificacion(odbcMySQL, "c:", "c:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal <> 0 Then
            MsgBox("ERROR!!. " & DirXml)
            Exit Sub
        End If

        ' A failed Generar_Clasificacion is reported above; otherwise only the TX1 call
        ' decides the message. DirXml is not cleared between the two calls, so this call receives
        ' whatever text the first one left in it.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TX1", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "Tx1", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        ' Only the TX1 result is judged here, with the same FIN, text or ERROR rule as the other
        ' handlers.
        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates the CAL output for one competition code into the Almacen Flash folder.
    ''' </summary>
    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Modelo As String
        DirXml = ""

        ''''Calendario
        Modelo = "COM=70508"
        ' Only the last assignment, COM=90769, survives to the Generar_Xml call.
        Modelo = "COM=74168"
        Modelo = "COM=74215"
        Modelo = "COM=1022"
        Modelo = "COM=73020"
        Modelo = "COM=73023"
        Modelo = "COM=73010"
        Modelo = "COM=1018"
        Modelo = "COM=30059"
        Modelo = "COM=90012"
        Modelo = "COM=1126"
        Modelo = "COM=1172"
        Modelo = "COM=30104"
        Modelo = "COM=20052"
        Modelo = "COM=74477"
        Modelo = "COM=73074"
        Modelo = "COM=90078"
        Modelo = "COM=74596"
        Modelo = "COM=73326"
        Modelo = "COM=74964"
        Modelo = "COM=90769"

        ' The comments here label 1 Remoto and 2 Local, while other handlers call the same values
        ' Produccion and Desarrollo remoto; either way 2 is the value left.
        iModoTrabajo = 1 'Remoto
        iModoTrabajo = 2 'Local



        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' Both branches are identical and pass 1 and Remoto where most other calls pass a drive
        ' and the OnLine folder.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CAL", "C:", "C:", "\Almacen\Flash\", "1", "Remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CAL", "C:", "C:", "\Almacen\Flash\", "1", "Remoto", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates the CSF output; the request strings here carry COM, FAS and JOR keys.
    ''' </summary>
    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        ' RetVal starts at 0, so if neither Case matched, the check below would report FIN rather
        ' than an error.
        RetVal = 0

        Maquina = Leer_Nombre_Maquina()

        GeneradorXml = New DRANEVIK.DRANEVIK

        Maquina = Leer_Nombre_Maquina()


        Dim Modelo As String
        DirXml = ""

        ' Only the final string, COM=2445&FAS=0&JOR=0, is passed to the generator.
        Modelo = "COM=90006&FAS=0&JOR=0"
        Modelo = "COM=73013&FAS=0&JOR=0"
        Modelo = "COM=73010&FAS=0&JOR=0"
        Modelo = "COM=73036&FAS=0&JOR=3"
        Modelo = "COM=73032&FAS=0&JOR=0"
        Modelo = "COM=31032&FAS=10&JOR=4"
        Modelo = "COM=73076&FAS=0&JOR=0"
        Modelo = "COM=74596&FAS=0&JOR=0"
        Modelo = "COM=73083&FAS=0&JOR=5"
        Modelo = "COM=20092&FAS=0&JOR=0"
        Modelo = "COM=74706&FAS=0&JOR=0"
        Modelo = "COM=40181&FAS=0&JOR=0"
        Modelo = "COM=30368&FAS=0&JOR=0"
        Modelo = "COM=73326&FAS=0&JOR=0"
        Modelo = "COM=30379&FAS=0&JOR=0"
        Modelo = "COM=90185&FAS=0&JOR=0"
        Modelo = "COM=92028&FAS=0&JOR=0"
        Modelo = "COM=73328&FAS=0&JOR=0"
        Modelo = "COM=40200&FAS=0&JOR=0"
        Modelo = "COM=73326&FAS=0&JOR=0"
        Modelo = "COM=73339&FAS=0&JOR=0"
        Modelo = "COM=90750&FAS=0&JOR=0"
        Modelo = "COM=73348&FAS=0&JOR=0"
        Modelo = "COM=2445&FAS=0&JOR=0"

        iModoTrabajo = 1 'Remoto
        iModoTrabajo = 2 'Local



        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' Case 2, the branch taken, writes to the OnLine folder on c:; Case 1 passes 4 and remoto
        ' in those two arguments instead.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "C:", "C:", "\Almacen\Flash\", "4", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Runs two batch routines directly instead of a single Generar_Xml call and checks no return
    ''' value.
    ''' </summary>
    Private Sub Button25_Click(sender As Object, e As EventArgs) Handles Button25.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        RetVal = 0

        Maquina = Leer_Nombre_Maquina()
        GeneradorXml = New DRANEVIK.DRANEVIK

        DirXml = ""

        iModoTrabajo = 1
        iModoTrabajo = 2
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' The routines run one after the other, the second with the arguments 90009 and 2; neither
        ' receives the connection opened above as an argument.
        EnviarTodoElciclismo()
        Sacar_Todas_Las_Jornadas(90009, 2)


        ' Reached as soon as both routines return, whatever they did, so fin here says nothing
        ' about success.
        MsgBox("fin")
    End Sub


    ''' <summary>
    ''' Generates DCO output; the generator is created before the connection, which is harmless
    ''' because neither is used until the call.
    ''' </summary>
    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        GeneradorXml = New DRANEVIK.DRANEVIK
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ''''DCO_DIRECTO
        Dim Modelo As String
        DirXml = ""

        Modelo = "COM=90037&JOR=168"
        ' COM=7400&JOR=0 replaces the string above and is what the call receives.
        Modelo = "COM=7400&JOR=0"


        ' Case 2 uses x: as the first drive and the Infofutbol folders, while Case 1 uses C: and
        ' the Almacen Flash folder.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "DCO", "C:", "C:", "\Almacen\Flash\", "2", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "DCO", "x:", "C:", "\Infofutbol\Flash\", "c:", "\infofutbol\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates RKG output from a request string that carries COM, TABLA and EQU, and in its last
    ''' form SIGLAS.
    ''' </summary>
    Private Sub Button22_Click(sender As Object, e As EventArgs) Handles Button22.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        GeneradorXml = New DRANEVIK.DRANEVIK
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ''DCF
        Dim Modelo As String
        DirXml = ""

        Modelo = "COM=30025&TABLA=0&EQU=0"
        Modelo = "COM=1421&TABLA=0&EQU=0"
        Modelo = "COM=30428&TABLA=178&EQU=0"

        ' This last string repeats COM=30428&TABLA=178 with SIGLAS=DCF added, and it is the one
        ' passed on.
        Modelo = "COM=30428&TABLA=178&SIGLAS=DCF&EQU=0"

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "RKG", "C:", "C:", "\Almacen\Flash\", "231", "remoto", Modelo, DirXml)
            Case 2

                ' The branch taken uses x: as the first drive and writes to the Almacen OnLine
                ' folder.
                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "RKG", "x:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Same RKG generation as Button22_Click, with a different list of request strings.
    ''' </summary>
    Private Sub Button23_Click(sender As Object, e As EventArgs) Handles Button23.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        DirXml = ""


        Dim Modelo As String

        ' All of these assignments run before the connection is opened; only the last,
        ' COM=40200&TABLA=269&EQU=0&SIGLAS=DCF, reaches Generar_Xml.
        Modelo = "COM=1022&TABLA=137&EQU=0&SIGLAS=DCF"
        Modelo = "COM=40020&TABLA=263&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1022&TABLA=141&EQU=0&SIGLAS=DCF"

        Modelo = "COM=1171&TABLA=200&EQU=215&SIGLAS=DCF"
        Modelo = "COM=1171&TABLA=200&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1171&TABLA=182&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1182&TABLA=171&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1171&TABLA=200&EQU=13&SIGLAS=DCF"
        Modelo = "COM=40070&TABLA=269&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1171&TABLA=181&EQU=3&SIGLAS=DCF"

        Modelo = "COM=1171&TABLA=200&EQU=0&SIGLAS=DCF"
        Modelo = "COM=1421&TABLA=141&EQU=0&SIGLAS=DCF"

        Modelo = "COM=276&TABLA=192&EQU=0&SIGLAS=DCF"
        Modelo = "COM=40200&TABLA=269&EQU=0&SIGLAS=DCF"

        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        GeneradorXml = New DRANEVIK.DRANEVIK
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        ' As in most handlers, Case 2 is taken because iModoTrabajo was left at 2 above.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "RKG", "C:", "C:", "\Almacen\Flash\", "231", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "RKG", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates CRF output for the competition in the last request string.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Modelo As String
        DirXml = ""

        ' Only COM=30379&JOR=0, the last assignment, is used; unlike several lines above it
        ' carries no FAS or FEC key.
        Modelo = "COM=1022&FAS=0&JOR=9&FEC=20131019"
        Modelo = "COM=1216&FAS=0&JOR=9&FEC=20140928"

        Modelo = "COM=1216&FAS=0&JOR=9&FEC=20150204"
        Modelo = "COM=1171&FEC=20150205"


        Modelo = "COM=1171&FEC=20150205&FAS=0&JOR=0"
        Modelo = "COM=30379&JOR=0"



        DirXml = ""

        ' Case 2 passes c: first and the Almacen OnLine folder; Case 1 passes 1 and remoto
        ' instead.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CRF", "C:", "c:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CRF", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select
        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates ALI output for the competition code in the last Modelo line.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String

        '''ficheros Render (XML)

        Modelo = "COM=94507" 'codigo compeiticion
        Modelo = "COM=73020"
        Modelo = "COM=73021"

        ' Modelo is fixed before the mode is set and the connection opened; the value used is
        ' COM=73337.
        Modelo = "COM=10009"
        Modelo = "COM=1126"
        Modelo = "COM=73327"
        Modelo = "COM=30379"
        Modelo = "COM=73337"

        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        ' The branch taken passes x: as the first drive; Case 1 passes C:, 1 and remoto.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "ALI", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "ALI", "x:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates U01 output from a request with URL and ITEM keys as well as COM.
    ''' </summary>
    Private Sub Button20_Click(sender As Object, e As EventArgs) Handles Button20.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String

        '''ficheros Render (XML)

        Modelo = "COM=73023&URL=1&ITEM=6" 'codigo compeiticion

        ' This replaces the previous string, so the call receives URL=2 and ITEM=7.
        Modelo = "COM=73023&URL=2&ITEM=7" 'codigo compeiticion

        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "U01", "C:", "C:", "\Almacen\Flash\", "2", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "U01", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Runs the DCG output twice for one competition and reports only on the second run unless the
    ''' first fails.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        DirXml = ""

        Dim Modelo As String

        Modelo = "COM=841" 'codigo competicion
        ' COM=1172 replaces COM=841, and both runs below use it.
        Modelo = "COM=1172" 'codigo competicion

        ' Two DCG runs for the same competition: the first writes to the OnLine folder, the second
        ' passes "1" and "remoto". The first RetVal is checked before the second run, and DirXml
        ' carries over from the first run into the second.
        RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "DCG", "C:", "C:", "\Infofutbol\Flash\", "c:", "\infofutbol\OnLine\", Modelo, DirXml)
        If RetVal <> 0 Then
            MsgBox("ERROR!!. " & DirXml)
            Exit Sub
        End If


        RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "DCG", "C:", "C:", "\Infofutbol\Flash\", "1", "remoto", Modelo, DirXml)


        ' A failure of the first run has already returned above, so reaching this point means only
        ' the second RetVal decides the message.
        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates PRF output for a competition and an IDCAL value taken from the last Modelo line.
    ''' </summary>
    Private Sub Button26_Click(sender As Object, e As EventArgs) Handles Button26.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String
        ''PRF
        Modelo = "COM=1031&IDCAL=68" 'codigo competicion
        Modelo = "COM=1031&IDCAL=1" 'codigo competicion
        Modelo = "COM=1126&IDCAL=34" 'codigo competicion
        Modelo = "COM=30058&IDCAL=305" 'codigo competicion
        Modelo = "COM=1093&IDCAL=1" 'codigo competicion
        ' Only COM=1576&IDCAL=31 reaches the call.
        Modelo = "COM=1576&IDCAL=31" 'codigo competicion
        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        ' The branch taken passes X: as the first drive; Case 1 passes C: with the same folders.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PRF", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PRF", "X:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Another PRF run, but with a JOR key instead of IDCAL and with mode 1 selected.
    ''' </summary>
    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String
        ''PRF
        Modelo = "COM=90037" 'codigo competicion
        ' Appending gives the request string COM=90037&JOR=0.
        Modelo = Modelo & "&JOR=0"
        ' Only 1 is assigned here, so Case 1 runs, passing 1 together with the Almacen OnLine
        ' folder.
        iModoTrabajo = 1 'Produccion

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PRF", "C:", "C:", "\Almacen\Flash\", "1", "\Almacen\OnLine\", Modelo, DirXml)

            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PRF", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                ' On success with no text, the local time from My.Computer.Clock is appended
                ' straight after FIN, with no space between them.
                MsgBox("FIN" & My.Computer.Clock.LocalTime.ToString())
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates POP output for the competition and IDCAL pair in the last Modelo line.
    ''' </summary>
    Private Sub Button16_Click(sender As Object, e As EventArgs) Handles Button16.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String
        ''POP 
        Modelo = "COM=1022&IDCAL=157" 'codigo competicion
        Modelo = "COM=1033&IDCAL=103" 'codigo competicion
        ' COM=1036&IDCAL=243 is the request that reaches Generar_Xml.
        Modelo = "COM=1036&IDCAL=243" 'codigo competicion
        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "POP", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                ' The branch taken passes x: as the first drive.
                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "POP", "x:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates POB output; as in the PRF and POP handlers, the request pairs COM with IDCAL.
    ''' </summary>
    Private Sub Button17_Click(sender As Object, e As EventArgs) Handles Button17.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String
        ''POB 
        Modelo = "COM=30058&IDCAL=133" 'codigo competicion
        Modelo = "COM=40047&IDCAL=18" 'codigo competicion
        Modelo = "COM=30059&IDCAL=158" 'codigo competicion
        Modelo = "COM=30058&IDCAL=37" 'codigo competicion
        Modelo = "COM=40200&IDCAL=2" 'codigo competicion
        ' Only the last assignment, COM=30368&IDCAL=2, is used.
        Modelo = "COM=30368&IDCAL=2" 'codigo competicion
        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "POB", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "POB", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select

        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates PB3 output for a single competition and IDCAL pair.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()
        DirXml = ""
        Dim Modelo As String
        ''PB3
        Modelo = "COM=30135&IDCAL=62" 'codigo competicion
        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing


      
        GeneradorXml = New DRANEVIK.DRANEVIK

        ' Case 2 is taken and writes to the Almacen OnLine folder on c:.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PB3", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "PB3", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Downloads a file rather than generating XML; no database connection or generator is
    ''' involved.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Fetches the URL held in the UrlWidgetsMotos setting into the path RutaLocal returns;
        ' this DownloadFile overload does not overwrite an existing file and throws instead, and
        ' nothing here catches that or a network failure.
        My.Computer.Network.DownloadFile(
            My.Settings.UrlWidgetsMotos,
            RutaLocal("C:\Infofutbol\WineList.txt"))


    End Sub

    ''' <summary>
    ''' Runs the ACTUALIZA_QUI update directly, with no mode switch, and reads RetVal as a three-way
    ''' result instead of the plain zero test.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing


        Dim Modelo As String
        DirXml = ""
        GeneradorXml = New DRANEVIK.DRANEVIK

        Modelo = "COM=10018"
        ' COM=0 replaces COM=10018, and the append gives COM=0&JOR=1.
        Modelo = "COM=0"
        Modelo = Modelo + "&JOR=1"

        RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "ACTUALIZA_QUI", "c:", "C:", "\Infofutbol\Flash\", "c:", "\infofutbol\OnLine\", Modelo, DirXml)

        Select Case RetVal

            Case 0 'Fin todas las competiciones actualizadas
                If Trim(DirXml) = "" Then
                    MsgBox("FIN")
                Else
                    MsgBox(DirXml)
                End If


            Case Is > 0 ' queda al menos una competicion por proceder a la actualizacion
                ' Trim turns the Integer into text, so a RetVal of 3 shows FALTAN 3 POR
                ' ACTUALIZAR, two carriage returns, then DirXml.
                MsgBox("FALTAN " + Trim(RetVal) + " POR ACTUALIZAR" & vbCr & vbCr & DirXml)


            ' Negative values are the only ones shown with the ERROR prefix; the handler then
            ' simply ends after the Select.
            Case Is < 0 ' error

                MsgBox("ERROR!!. " & DirXml)


        End Select


    End Sub

    ''' <summary>
    ''' Generates QUC output.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing


        Dim Modelo As String
        DirXml = ""

        Modelo = "COM=10014"
        ' COM=0 replaces COM=10014 and is passed with no other key.
        Modelo = "COM=0"


        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "QUC", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "QUC", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates QUJ output with a JOR key appended to the competition code.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto
        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing


        Dim Modelo As String
        DirXml = ""

        Modelo = "COM=10017"
        Modelo = "COM=0"

        ' Modelo becomes COM=0&JOR=0.
        Modelo = Modelo & "&JOR=0"


        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "QUJ", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                ' The branch taken passes X: as the first drive and the Almacen OnLine folder.
                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "QUJ", "X:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates CR3 output from a single request string carrying COM and FEC.
    ''' </summary>
    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing
        GeneradorXml = New DRANEVIK.DRANEVIK

        DirXml = ""

        Dim Modelo As String

        Modelo = "COM=9995&FEC=20211008" 'cro partido

        ' Case 2 is taken, since iModoTrabajo was left at 2.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CR3", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CR3", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates TCM output for the list request COM=9999.
    ''' </summary>
    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        DirXml = ""
        Dim Modelo As String

        Modelo = "COM=9999" 'lista

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        ' Case 2 writes to the Almacen OnLine folder; Case 1 passes 1 and remoto instead.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TCM", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TCM", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates TC1 output; the request adds a CLI key to the list request used by Button18_Click.
    ''' </summary>
    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        DirXml = ""
        Dim Modelo As String

        Modelo = "COM=9999&CLI=99" 'lista

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TC1", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "TC1", "c:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates CCO output from a request with LISTA and DES keys.
    ''' </summary>
    Private Sub Button27_Click(sender As Object, e As EventArgs) Handles Button27.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        DirXml = ""
        Dim Modelo As String

        ' The DES value is passed exactly as written, spaces and hyphen included, inside the
        ' request string.
        Modelo = "COM=9999&LISTA=12&DES=UCI PRO-TOUR" '' DESCRIPCION

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        ' Both branches pass C: as the first drive; they differ only in the last two arguments, 1
        ' and remoto against c: and the OnLine folder.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CCO", "C:", "C:", "\Almacen\Flash\", "1", "remoto", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "CCO", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Generates AGE output; the request carries IDCLIMASTER and IDALIAS keys with the list code.
    ''' </summary>
    Private Sub BtnAgenda_Click(sender As Object, e As EventArgs) Handles BtnAgenda.Click
        Dim RetVal As Integer
        Dim DirXml As String
        DirXml = ""
        Maquina = Leer_Nombre_Maquina()


        iModoTrabajo = 1 'Produccion
        iModoTrabajo = 2 'Desarrollo remoto

        DirXml = ""
        Dim Modelo As String


        Modelo = "COM=9999&IDCLIMASTER=0&IDALIAS=0" ''  ORIGEN (DE DONDE COLECCIONA)
        ' This replaces the all-zero variant above, so the call receives
        ' IDCLIMASTER=99&IDALIAS=50.
        Modelo = "COM=9999&IDCLIMASTER=99&IDALIAS=50"

        bdODBC = New ODBCconnection
        odbcMySQL = bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, "W")

        bdODBC = Nothing

        GeneradorXml = New DRANEVIK.DRANEVIK

        ' Both branches make the identical call, so the mode value does not change the result.
        Select Case iModoTrabajo
            Case 1

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "AGE", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)
            Case 2

                RetVal = GeneradorXml.Generar_Xml(odbcMySQL, "AGE", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", Modelo, DirXml)

        End Select


        If RetVal = 0 Then
            If Trim(DirXml) = "" Then
                MsgBox("FIN")
            Else
                MsgBox(DirXml)
            End If
        Else

            MsgBox("ERROR!!. " & DirXml)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Does nothing; no connection or generator exists until a button is clicked.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
