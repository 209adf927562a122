Imports System.Data.Common
Imports System.Data.Odbc

Module Mdl_BaseDatos
    '//Actualizar la tabla Clasificacion[Fin] en la base de datos
    '//Actualizamos la base de datos con los datos que tenemos en la tabla temporal "ClasificacionTmp"
    Public Function ActualizarClasificacionEnBase(ByRef sMensaje As String) As Integer
        Dim RsClasi As OdbcDataAdapter
        Dim cb As OdbcCommandBuilder
        Dim SQL As String
        Dim DtTabla As DataSet
        Dim RowsActDatos() As DataRow
        Dim szSelect As String
        Dim szSort As String
        Dim nReg As DataRow
        Dim DtTablaActReal As DataTable

        Dim uReg As Short
        Dim I2 As Short

        DtTablaActReal = DsClasificacion.Tables("ClasificacionTmp")

        ' Comparing a number with Nothing tests for zero, so a round of 0 is stored and deleted as
        ' round 1.
        If DatosGenerales.strClf.iJorFin = Nothing Then
            uReg = 1
        Else
            uReg = DatosGenerales.strClf.iJorFin
        End If

        sMensaje = ""

        '//Si en la tabla "Clasificacion" hay registros los borramos al principio
        If DatosGenerales.Datos_Param.iClfFin = 1 Then
            ' The final table keeps one set of rows per competition, so every phase and round is
            ' cleared; the regular table clears only this phase and round.
            Call BorrarClasificaciones("ClasificacionFin", DatosGenerales.strCompe.idCompe)
        Else
            Call BorrarClasificaciones("Clasificacion", DatosGenerales.strCompe.idCompe, DatosGenerales.strClf.iCodFase, uReg)
        End If

        Try
            If DatosGenerales.Datos_Param.iClfFin = 1 Then
                SQL = "SELECT * FROM ClasificacionFin"
            Else
                SQL = "SELECT * FROM Clasificacion"
            End If

            SQL = SQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
            SQL = SQL & " AND CodFase = " & Trim(DatosGenerales.strClf.iCodFase)
            SQL = SQL & " AND Jornada = " & Trim(uReg)

            '//Abrimos el RecordSet a la tabla de la clasificacion
            RsClasi = New OdbcDataAdapter(SQL, DatosGenerales.odbcMySQL)

            '//Para que se actualice automáticamente
            cb = New OdbcCommandBuilder(RsClasi)

            '//Creamos el DataSet
            DtTabla = New DataSet

            ' Filling with the same WHERE as the delete gives the table schema for NewRow, and the
            ' command builder turns the added rows into INSERTs.
            RsClasi.Fill(DtTabla)

            ' BorrarClasificaciones only logs a failed delete, so rows can survive to this point.
            ' They are logged and the function returns 1000, so no new rows are added beside them.
            If DtTabla.Tables(0).Rows.Count > 0 Then
                Call WriteLog("ActualizarClasificacionEnBase,sql: " & SQL & ". La tabla no esta vacia, Tiene filas sin eliminar: " & Trim$(DtTabla.Tables(0).Rows.Count))
                Throw New Exception("La tabla no esta vacia, Tiene filas sin eliminar: " & Trim$(DtTabla.Tables(0).Rows.Count))
            End If

            '// A partir de la Tabla ClasificacionTmp hacemos un DataRow con esta equipos que cumplen el criterio
            szSelect = "idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            szSort = "Puesto"
            ' Only the competition filters the temp rows. Each row keeps its own CodFase, but
            ' Jornada is forced to uReg. With no match, UBound is -1 and the loop adds nothing.
            RowsActDatos = DtTablaActReal.Select(szSelect, szSort)

            '//Tag : Guardamos datos
            '//Recorremos el dataset con nuestros datos
            For I2 = 0 To UBound(RowsActDatos)
                '//Fila nueva
                nReg = DtTabla.Tables(0).NewRow

                nReg("idDeporte") = DatosGenerales.strCompe.idDeporte
                nReg("Temporada") = DatosGenerales.strCompe.Temporada
                nReg("idCompe") = DatosGenerales.strCompe.idCompe
                nReg("idEquipo") = Trim$(RowsActDatos(I2).Item("idEquipo"))
                nReg("CodFase") = Trim$(RowsActDatos(I2).Item("CodFase"))
                nReg("Jornada") = uReg
                nReg("Grupo") = Trim$(RowsActDatos(I2).Item("Grupo"))
                '//no quitar sin quitan los puestos manuales del sql
                If Not DatosGenerales.strClf.bManual Then
                    nReg("Puesto") = Trim$(RowsActDatos(I2).Item("Puesto"))
                End If
                nReg("NPuntos") = Trim$(RowsActDatos(I2).Item("Puntos"))
                nReg("NPartidosJugados") = Trim$(RowsActDatos(I2).Item("PJ"))
                nReg("NPartidosGanados") = Trim$(RowsActDatos(I2).Item("PG"))
                nReg("NPartidosEmpatados") = Trim$(RowsActDatos(I2).Item("PE"))
                nReg("NPartidosPerdidos") = Trim$(RowsActDatos(I2).Item("PP"))
                nReg("NGolesAFavor") = Trim$(RowsActDatos(I2).Item("GF"))
                nReg("NGolesEnContra") = Trim$(RowsActDatos(I2).Item("GC"))
                nReg("NPuntosCasa") = Trim$(RowsActDatos(I2).Item("PuntosC"))
                nReg("NPartidosJugadosCasa") = Trim$(RowsActDatos(I2).Item("PJC"))
                nReg("NPartidosGanadosCasa") = Trim$(RowsActDatos(I2).Item("PGC"))
                nReg("NPartidosEmpatadosCasa") = Trim$(RowsActDatos(I2).Item("PEC"))
                nReg("NPartidosPerdidosCasa") = Trim$(RowsActDatos(I2).Item("PPC"))
                nReg("NGolesAFavorCasa") = Trim$(RowsActDatos(I2).Item("GFC"))
                nReg("NGolesEnContraCasa") = Trim$(RowsActDatos(I2).Item("GCC"))
                nReg("NPuntosFuera") = Trim$(RowsActDatos(I2).Item("PuntosF"))
                nReg("NPartidosJugadosFuera") = Trim$(RowsActDatos(I2).Item("PJF"))
                nReg("NPartidosGanadosFuera") = Trim$(RowsActDatos(I2).Item("PGF"))
                nReg("NPartidosEmpatadosFuera") = Trim$(RowsActDatos(I2).Item("PEF"))
                nReg("NPartidosPerdidosFuera") = Trim$(RowsActDatos(I2).Item("PPF"))
                nReg("NGolesAFavorFuera") = Trim$(RowsActDatos(I2).Item("GFF"))
                nReg("NGolesEnContraFuera") = Trim$(RowsActDatos(I2).Item("GCF"))
                nReg("PuestoC") = Trim$(RowsActDatos(I2).Item("PuestoCo"))
                nReg("GB") = Trim$(RowsActDatos(I2).Item("GB"))
                nReg("ConJ") = Trim$(RowsActDatos(I2).Item("PCJ"))
                nReg("ConG") = Trim$(RowsActDatos(I2).Item("PCG"))
                nReg("ConP") = Trim$(RowsActDatos(I2).Item("PCP"))
                nReg("idEstado") = Trim$(RowsActDatos(I2).Item("PST"))
                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    nReg("DifPuestos") = 0
                Else
                    ' Positive means the team climbed: 5th last round and 3rd now gives 2. The
                    ' temp row's Puesto is used even when manual positions leave the stored Puesto
                    ' empty.
                    nReg("DifPuestos") = GetVariacion(CInt(RowsActDatos(I2).Item("idEquipo")), CShort(Trim$(RowsActDatos(I2).Item("Puesto"))))
                End If
                nReg("Clasificado") = 0
                '//Ver si si esta clasificado o ya busquialo o no
                nReg("YaClasificado") = -1
                ' If PUNdivPJ is missing or cannot be stored, the -1 set above is kept.
                Try
                    nReg("YaClasificado") = Trim$(RowsActDatos(I2).Item("PUNdivPJ"))
                Catch ex As Exception
                    nReg("YaClasificado") = -1
                End Try

                '//Metemos los datos
                DtTabla.Tables(0).Rows.Add(nReg)
            Next

            '//Actualizamos
            Try
                ' An update failure is logged and passed on, so the function returns 1000.
                RsClasi.Update(DtTabla)
            Catch ex As Exception
                Call WriteLog(ex.ToString)
                Throw
            End Try

            '//Destruimos objetos
            RsClasi = Nothing
            cb = Nothing
            DtTabla = Nothing

            ' 0 means success; 1000 with the exception text in sMensaje means a failure while
            ' building the query, filling, copying or saving rows.
            ActualizarClasificacionEnBase = 0

        Catch ex As Exception
            ActualizarClasificacionEnBase = 1000

            sMensaje = ex.ToString
        End Try

    End Function

    '//Esta funcion la llamamos desde la rutina ActualizarClasificación para saber la variación que existe
    '//con la jornada anterior
    Function GetVariacion(ByVal idEquipo As Integer, ByVal idPuestoActual As Short) As Short
        Dim SQL As String
        Dim Rs1 As OdbcDataAdapter
        Dim DtClasificacion As DataTable

        ' Round 1 or earlier has no previous round to compare with. A round of 0, stored as round
        ' 1, also lands here.
        If DatosGenerales.strClf.iJorFin <= 1 Then
            GetVariacion = 0
            Exit Function
        End If

        If DatosGenerales.Datos_Param.iClfFin = 1 Then
            SQL = "SELECT * FROM ClasificacionFin"
        Else
            SQL = "SELECT * FROM Clasificacion"
        End If

        SQL = SQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
        SQL = SQL & " AND CodFase = " & Trim(DatosGenerales.strClf.iCodFase)
        ' The comparison uses the round just before iJorFin, in the same competition and phase.
        SQL = SQL & " AND Jornada = " & Trim(DatosGenerales.strClf.iJorFin - 1)
        SQL = SQL & " AND idEquipo = " & Trim(idEquipo)

        DtClasificacion = New DataTable

        '//Para ver si está el registro existe
        Try

            Rs1 = New OdbcDataAdapter(SQL, DatosGenerales.odbcMySQL)

            Rs1.Fill(DtClasificacion)

            '//destruimos el objeto
            Rs1.Dispose()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
            GetVariacion = 0
            Exit Function
        End Try

        Rs1 = Nothing

        Try
            If DtClasificacion.Rows.Count > 0 Then
                ' Previous minus current: 7th before and 4th now gives 3, and a drop gives a
                ' negative value. A team with no earlier row, or a Puesto that cannot be
                ' converted, gives 0.
                GetVariacion = CShort(DtClasificacion.Rows(0).Item("Puesto") - idPuestoActual)
            Else
                GetVariacion = 0
            End If

            '//Destruimo el objeto
            DtClasificacion = Nothing
        Catch ex As Exception
            GetVariacion = 0
        End Try

    End Function

    '//Borra las filas de la competición y, si se indican fase y jornada, solo las de esa fase y jornada
    Sub BorrarClasificaciones(ByVal szTabla As String, ByVal idCompe As Integer, Optional ByVal iFase As Short = -1, Optional ByVal iJor As Short = -1)
        Dim SQL As String
        Dim cmd As OdbcCommand

        SQL = "DELETE FROM " & szTabla

        SQL = SQL & " WHERE idCompe = " & Trim(idCompe)

        ' Both values must be given to narrow the delete. With the default -1, every row of the
        ' competition goes.
        If iFase > -1 And iJor > -1 Then
            SQL = SQL & " AND CodFase = " & Trim(iFase)
            SQL = SQL & " AND Jornada = " & Trim(iJor)
        End If

        '//Borramos
        cmd = New OdbcCommand(SQL, DatosGenerales.odbcMySQL)

        Try
            ' Errors are logged, not raised, so the caller carries on.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
        End Try
    End Sub
End Module
