Imports System.Timers
Imports System.Data
Imports System.Threading
Imports Nad2010
Imports Nad2010Dato

Imports Nad2010CrypAPI


''' <summary>
''' Keeps each company's encryption keys in ClaveCliente and ClaveClienteDato: it creates keys
''' encrypted under the SERVER key file, hands the next newer key to a client, keeps only the three
''' newest sequences per company, and runs a timed daily pass that replaces expired keys.
''' SetConexion, SetCrypAPI and Carpeta must be set before any key operation is used.
''' </summary>
Public Class cTGestionClave
    ''' <summary>
    ''' Interval is set to 60 seconds in New; WithEvents lets tmrControl_Tick handle Elapsed.
    ''' </summary>
    Private WithEvents tmrControl As System.Timers.Timer
    Private Fto As Nad2010.NadFormato
    ''' <summary>
    ''' Holds the loaded SERVER key file. ClaveID = 0 means nothing is loaded yet, and several
    ''' methods load it on demand.
    ''' </summary>
    Private oKEK As cTArchivoClave
    ''' <summary>
    ''' Last error text. Callers read it through MSError, which also clears it.
    ''' </summary>
    Private sError As String
    Private sCarpeta As String
    ''' <summary>
    ''' Daily process time as an "HHmm" string, compared numerically in the tick handler.
    ''' </summary>
    Private sHoraProceso As String
    ''' <summary>
    ''' Date ("yyyy-MM-dd") of the last control pass, so the pass runs at most once per day.
    ''' </summary>
    Private sFecControl As String
    ''' <summary>
    ''' Key validity in days. -1 means not yet read from ParamSistema.
    ''' </summary>
    Private nPerClave As Long
    ''' <summary>
    ''' Mirrors Enabled. ControlClave checks it between companies so it can stop early.
    ''' </summary>
    Private bEnabled As Boolean
    Private oMClave As cTModuloClave

    Private Enum TIPO_CLAVEESTADO
        ceClaveActual
        ceClaveReemplazada
    End Enum

#Region "Propiedades WriteOnly"

    Private oDatos As NadAccesoDato
    Private oCryp As NadCrypAPI

    Public WriteOnly Property SetConexion() As Object
        Set(ByVal Value As Object)
            oDatos = Value
        End Set
    End Property
    Public WriteOnly Property SetCrypAPI() As Object
        Set(ByVal Value As Object)
            oCryp = Value
            ' oKEK needs the same crypto object to read and write the key file, which is why it
            ' gets it here too.
            oKEK.SetCrypAPI = Value
        End Set
    End Property
#End Region

#Region "Propiedades ReadOnly"
    ''' <summary>
    ''' Setting this starts or stops the timer. The tick handler restarts the timer only while this
    ''' stays True.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Enabled = bEnabled
        End Get
        Set(ByVal Value As Boolean)
            bEnabled = Value
            tmrControl.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading clears the text, so a second read returns "" until a new error occurs.
    ''' </summary>
    Public ReadOnly Property MSError() As String
        Get
            MSError = sError
            sError = ""
        End Get
    End Property
#End Region

#Region "Propiedades ReadWrite"

    ''' <summary>
    ''' Blank values are ignored and the previous folder is kept. The stored value always ends in a
    ''' backslash after CarpetaClave: "C:\Claves" and "C:\Claves\" both become "C:\Claves\".
    ''' </summary>
    Public Property Carpeta() As String
        Get
            Carpeta = sCarpeta
        End Get
        Set(ByVal Value As String)
            If Trim(Value) <> "" Then
                sCarpeta = Trim(Value)
                CarpetaClave()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Removes one trailing backslash, creates the folder when Dir finds nothing, then adds the
    ''' backslash back. SErr is also the normal fall-through, so the backslash is appended even when
    ''' MkDir fails.
    ''' </summary>
    Private Sub CarpetaClave()
        On Error GoTo SErr

        If sCarpeta = "" Then
            Exit Sub
        End If

        If Mid(sCarpeta, Len(sCarpeta), 1) = "\" Then
            sCarpeta = Mid(sCarpeta, 1, Len(sCarpeta) - 1)
        End If

        If Trim(Dir(sCarpeta, FileAttribute.Directory)) = "" Then
            MkDir(sCarpeta)
        End If

SErr:
        sCarpeta = sCarpeta + "\"

        On Error GoTo 0
    End Sub
#End Region

    ''' <summary>
    ''' ICliente holds the company id in characters 1-6 and the client's current key sequence in
    ''' characters 37-42, so it needs at least 42 characters. On success it returns True with the
    ''' reply in IRespuesta. On failure it returns False and logs sError.
    ''' </summary>
    Public Function ValidarClave(ByVal ICliente As String, ByRef IRespuesta As String) As Boolean
        Dim Tabla As DataTable
        Dim nClaveIDSec As Long
        Dim sIDEmpresa As String
        Dim Clave As String
        Dim ClaveKCT As String
        Dim ClaveKEKCT As String
        Dim ClaveKEK As String
        Dim Sql As String
        Dim sClaveProceso As String
        Dim sLogEvento As String
        Dim sIDClave As String

        ValidarClave = False

        On Error GoTo ErrProc

        ' Preset so that errors raised before the message is parsed are logged under SERVER.
        sIDEmpresa = "SERVER"
        IRespuesta = ""

        If Trim(sCarpeta) = "" Then
            sError = "Falta Especificar Carpeta Claves"
            GoTo SErr
        End If

        ' Parsed before the length check, so even a short message is logged with its company id.
        sIDEmpresa = Trim(Mid(ICliente, 1, 6))

        If Len(ICliente) < 42 Then
            sError = "Mensaje Inicio Sesion Incompleto"
            GoTo SErr
        End If

        ' Val gives 0 for non-numeric text. For example "000007" gives 7.
        nClaveIDSec = Val(Mid(ICliente, 37, 6))

        Tabla = Nothing

        ' Uses >= to ask whether any active, unexpired key exists at or above the client's
        ' sequence. If none does, GenerarClave creates one numbered above it.
        Sql = "Select * From ClaveCliente Cc Inner Join ClaveClienteDato Cd On Cc.EmpId = Cd.CldEmpId And Cc.ClaIDSecuencia = Cd.CldIDSecuencia Where Cc.EmpId = '" + Replace(sIDEmpresa, "'", "''") + "'" + _
              " And Cc.ClaActiva = 1 And Cc.ClaFechaVence > " + Fto.FechaSQL(System.DateTime.Now) + _
              " And Cc.ClaIDSecuencia >= " & nClaveIDSec & " Order By Cc.ClaIDSecuencia Asc"
        Tabla = oDatos.GetTable(Sql)

        'Verificar si se necesita generar Clave
        If Tabla.Rows.Count = 0 Then
            ' GenerarClave has already set and logged sError, so this only returns False.
            If GenerarClave(sIDEmpresa, nClaveIDSec) = False Then
                Exit Function
            End If

        End If

        Tabla = Nothing
        ' Uses a strict > so that only keys newer than the client's own are sent, lowest sequence
        ' first.
        Sql = "Select * From ClaveCliente Cc Inner Join ClaveClienteDato Cd On Cc.EmpId = Cd.CldEmpId And Cc.ClaIDSecuencia = Cd.CldIDSecuencia Where Cc.EmpId = '" + Replace(sIDEmpresa, "'", "''") + "'" + _
              " And Cc.ClaActiva = 1 And Cc.ClaFechaVence > " + Fto.FechaSQL(System.DateTime.Now) + _
              " And Cc.ClaIDSecuencia > " & nClaveIDSec
        Sql = Sql + " Order By Cc.ClaIDSecuencia Asc"
        Tabla = oDatos.GetTable(Sql)

        If Tabla.Rows.Count > 0 Then
            ' Loads the SERVER key file on first use.
            If oKEK.ClaveID() = 0 Then
                oKEK.IDArchivo = "SERVER"
                oKEK.Carpeta = sCarpeta
                oKEK.CargarArchivoClave()
            End If

            ' Maps the key id stored with the row to the on-disk key that encrypted it. Empty
            ' means that key file is not loaded.
            sIDClave = oKEK.ClaveKEKID("SERVER", Tabla.Rows(0).Item("CldIDClave"))

            If sIDClave = "" Then
                sError = "No Existe Clave en Disco asociada a IDClave"
                GoTo SErr
            End If

            ' All four fields decrypt with the same key, but only Clave is checked for an empty
            ' result.
            Clave = DesencriptarCampo(oCryp, Tabla.Rows(0).Item("CldClaveK"), sIDClave)
            ClaveKEK = DesencriptarCampo(oCryp, Tabla.Rows(0).Item("CldClaveKEK"), sIDClave)
            ClaveKCT = DesencriptarCampo(oCryp, Tabla.Rows(0).Item("CldClaveKCT"), sIDClave)
            ClaveKEKCT = DesencriptarCampo(oCryp, Tabla.Rows(0).Item("CldClaveKEKCT"), sIDClave)

            If Clave = "" Then
                sError = "Error al Desencriptar Clave asociada a IDClave"
                GoTo SErr
            End If

            ' "02" tells the client more keys follow. For example, a client at 5 with keys 6 and 7
            ' stored gets 6 with "02". Its next request, sent with 6, gets 7 with "01".
            If Tabla.Rows.Count = 1 Then
                sClaveProceso = oMClave.CodRESPUESTA.crAPROBADO
            Else
                sClaveProceso = oMClave.CodRESPUESTA.crSIGMENSAJE
            End If

            ' Reply layout: 2-character code, 6-digit sequence, version text, 2-digit algorithm,
            ' the four decrypted keys, then the creation and expiry dates as yyyyMMdd.
            sClaveProceso = sClaveProceso &
                            Format(Tabla.Rows(0).Item("ClaIDSecuencia"), "000000") &
                            Tabla.Rows(0).Item("ClaVersion") &
                            Format(Tabla.Rows(0).Item("ClaIDAlgoritmo"), "00")
            sClaveProceso = sClaveProceso + Clave + ClaveKEK + ClaveKCT + ClaveKEKCT +
                            Format(Tabla.Rows(0).Item("ClaFechaCreado"), "yyyyMMdd") +
                            Format(Tabla.Rows(0).Item("ClaFechaVence"), "yyyyMMdd")
            sLogEvento = "Enviar Clave de Encriptacion - IDEmpresa : " + sIDEmpresa + " IDSecuencia : " & Tabla.Rows(0).Item("ClaIDSecuencia")
            GuardarLogEventos(sLogEvento)
        Else
            ' The client already holds the newest key, so the reply is "01" plus its own sequence,
            ' e.g. "01000007".
            sClaveProceso = oMClave.CodRESPUESTA.crAPROBADO + Format(nClaveIDSec, "000000")

        End If

        IRespuesta = sClaveProceso
        ValidarClave = True

Salir:
        On Error GoTo 0
        Exit Function

' Shared failure path: adds context, logs, then returns False through Salir. ErrProc turns runtime
' errors into sError first.
SErr:
        sError = "ERROR al Validar Clave - " + "IDEmpresa : " + sIDEmpresa + " - " + sError

        GuardarLogEventos(sError)
        GoTo Salir

ErrProc:
        sError = Err.Number & " " & Err.Description
        GoTo SErr
    End Function

    ''' <summary>
    ''' Makes sure an active, unexpired SERVER key exists and generates one (including a new key
    ''' file) if not. Returns False only when generation fails.
    ''' </summary>
    Public Function ValidarClaveServer() As Boolean
        Dim TbSQL As DataTable
        Dim sSql As String

        ValidarClaveServer = False

        On Error GoTo ErrProc

        sSql = "Select * From ClaveCliente Cc Inner Join ClaveClienteDato Cd On Cc.EmpId = Cd.CldEmpId And Cc.ClaIDSecuencia = Cd.CldIDSecuencia Where Cc.EmpId = 'SERVER' And ClaActiva = 1" + _
               " And ClaFechaVence > " + Fto.FechaSQL(System.DateTime.Now) + " Order By Cc.ClaIDSecuencia Asc"

        TbSQL = oDatos.GetTable(sSql)

        If TbSQL.Rows.Count = 0 Then
            If GenerarClave("SERVER") = False Then Exit Function
        End If

        ValidarClaveServer = True
Salir:
        On Error GoTo 0
        Exit Function

SErr:
        sError = "ERROR al Validar Clave Server - " + sError
        GuardarLogEventos(sError)
        GoTo Salir

ErrProc:
        sError = Err.Number & " " & Err.Description
        GoTo SErr
    End Function

    ''' <summary>
    ''' Creates the next key sequence for a company. It generates random keys, encrypts them under
    ''' the current SERVER key, inserts them, marks older sequences as replaced and prunes to three.
    ''' For SERVER it first writes and loads a new key file.
    ''' </summary>
    Private Function GenerarClave(ByVal sIDEmpresa As String, Optional ByVal nIDSecBase As Long = 0) As Boolean
        Dim nIDSec As Long
        Dim dFechaGen As Date
        Dim dFechaVence As Date
        Dim nClaveID As Long
        Dim sVersion As String
        Dim TblSQL As DataTable
        Dim Clave As String
        Dim ClaveKCT As String
        Dim ClaveKEKCT As String
        Dim ClaveKEK As String
        Dim Sql As String
        Dim Mensaje As String

        Dim KEY As cTArchivoClave.ESTRUCTURACLAVE

        GenerarClave = False

        On Error GoTo ErrProc

        ' Loads the validity period on first use.
        If nPerClave = -1 Then
            CargarParamTAPunto()
        End If

        ' Stays -1 when the parameter row is missing, which stops generation here.
        If nPerClave < 1 Then
            sError = "Periodo de Validez de Clave Incorrecto - Valor : " + CStr(nPerClave)
            GoTo SErr
        End If

        If Trim(sCarpeta) = "" Then
            sError = "Falta Especificar Carpeta Claves"
            GoTo SErr
        End If

        ' ClaveRG (32 characters) goes into the CldClaveKEK column. For SERVER it is also written
        ' to disk as the new key-encrypting key.
        Dim ClaveK As String = oCryp.GenPassword(16, False)
        Dim ClaveRG As String = oCryp.GenPassword(32, False)
        Dim ClaveKCTGen As String = oCryp.GenPassword(16, False)
        Dim ClaveKEKCTGen As String = oCryp.GenPassword(32, False)

        sVersion = VersionActual("")
        Sql = "Select Max(ClaIDSecuencia) IDSec From ClaveCliente Where EmpId ='" + Replace(sIDEmpresa, "'", "''") + "'"
        TblSQL = oDatos.GetTable(Sql)
        ' The "0" prefix makes an empty maximum read as 0, so a company's first sequence is 1.
        nIDSec = Val("0" & TblSQL.Rows(0).Item("IDSec")) + 1
        ' Keeps the new sequence above the one the client reported. With a table maximum of 4, a
        ' client at 9 gives 10, while a client at 2 gives 5.
        If nIDSecBase > 0 Then
            If nIDSecBase >= nIDSec Then
                nIDSec = nIDSecBase + 1
            End If
        End If
        dFechaGen = Date.Now
        ' For example, a 180-day period from the generation date gives an expiry 180 days later.
        dFechaVence = DateAdd("d", nPerClave, dFechaGen)

        If oKEK.ClaveID = 0 Then
            oKEK.IDArchivo = "SERVER"
            oKEK.Carpeta = sCarpeta
            oKEK.CargarArchivoClave()
        End If

        ' For SERVER, the new key file is written and reloaded. The loaded ClaveID must equal the
        ' new sequence, which proves the encryption below uses the new key.
        If sIDEmpresa = "SERVER" Then
            KEY.IDEmpresa = "SERVER"
            KEY.IDSecuencia = nIDSec
            KEY.Version = sVersion
            KEY.IDAlgoritmo = 3
            KEY.FechaCreado = Format(dFechaGen, "yyyy-MM-dd")
            KEY.FechaVence = Format(dFechaVence, "yyyy-MM-dd")
            KEY.Clave = ClaveRG

            oKEK.Carpeta = sCarpeta
            If oKEK.GrabarArchivoClave(KEY) = False Then
                sError = oKEK.MSError
                GoTo SErr
            End If

            oKEK.CargarArchivoClave()
            If oKEK.ClaveID = 0 Then
                sError = "No Existe Archivo/s de Clave en Disco"
                GoTo SErr
            Else
                If oKEK.ClaveID <> KEY.IDSecuencia Then
                    sError = "No se pudo Cargar Clave KEK generada - IDSecuencia : " & nIDSec
                    GoTo SErr
                End If
            End If

        Else
            ' Other companies can only be keyed once some SERVER key file is loaded.
            If oKEK.ClaveID = 0 Then
                sError = "No Existe Archivo/s de Clave en Disco"
                GoTo SErr
            End If
        End If
        ' Stored as CldIDClave so ValidarClave can later find the key that decrypts these fields.
        nClaveID = oKEK.ClaveID
        ClaveKEK = oKEK.ClaveKEK()

        Clave = EncriptarCampo(oCryp, ClaveK, ClaveKEK)
        ClaveRG = EncriptarCampo(oCryp, ClaveRG, ClaveKEK)
        ClaveKCT = EncriptarCampo(oCryp, ClaveKCTGen, ClaveKEK)
        ClaveKEKCT = EncriptarCampo(oCryp, ClaveKEKCTGen, ClaveKEK)

        ' Only Clave and ClaveRG are checked for failed encryption.
        If Trim(Clave) = "" Or Trim(ClaveRG) = "" Then
            sError = "Falla en Metodo de Encriptacion"
            GoTo SErr
        End If

        ' New rows start with ClaActiva 1 and ClaIDEstado 0. The update below moves older
        ' sequences to state 1.
        Sql = "Insert Into ClaveCliente (EmpId,ClaIDSecuencia,ClaFechaCreado,ClaFechaVence,ClaVersion,ClaIDAlgoritmo,ClaActiva,ClaIDEstado,ClaFechaEstado) Values ('" + Replace(sIDEmpresa, "'", "''") + "'," & nIDSec &
                    "," + Fto.FechaSQL(dFechaGen) + "," + Fto.FechaSQL(dFechaVence) + ",'" + sVersion + "',3,1,0," + Fto.FechaSQL(System.DateTime.Now) + ")"
        oDatos.Ejecutar(Sql, False)

        Sql = "Insert Into ClaveClienteDato (CldEmpId,CldIDSecuencia,CldClaveK,CldClaveKEK,CldClaveKCT,CldClaveKEKCT,CldIDClave) Values ('" + Replace(sIDEmpresa, "'", "''") + "'," & nIDSec & Chr(44) & Chr(39) & Clave &
              Chr(39) & Chr(44) & Chr(39) & ClaveRG & Chr(39) & Chr(44) & Chr(39) & ClaveKCT & Chr(39) & Chr(44) & Chr(39) & ClaveKEKCT & Chr(39) & Chr(44) & nClaveID & ")"
        oDatos.Ejecutar(Sql, False)

        If sIDEmpresa = "SERVER" Then
            ' Keeps a copy of the SERVER key's encrypted values in ClaveTAPunto.
            Sql = "Insert Into ClaveTAPunto (ClaTAPEmpId,ClaTAPIDSecuencia,ClaTAPFechaCreado,ClaTAPFechaVence,ClaTAPVersion,ClaTAPIDAlgoritmo,ClaTAPClave,ClaTAPClaveKCT,ClaTAPClaveKEKCT) Values('" & KEY.IDEmpresa &
                  "'," & KEY.IDSecuencia & Chr(44) & Fto.FechaSQL(dFechaGen) & "," & Fto.FechaSQL(dFechaVence) & ",'" & KEY.Version & "'," & KEY.IDAlgoritmo & ",'" & Clave & "','" & ClaveKCT &
                  "','" & ClaveKEKCT & "')"
            oDatos.Ejecutar(Sql, False)
        End If
        ' Moving older rows to state 1 removes them from ControlClave's selection, which only
        ' picks state 0, so an expired key is replaced only once.
        Sql = "UpDate ClaveCliente Set ClaIDEstado = 1, ClaFechaEstado =" + Fto.FechaSQL(Date.Now) + " Where EmpId = '" + Replace(sIDEmpresa, "'", "''") + "' And ClaIDEstado = 0" +
              " And ClaIDSecuencia < " & nIDSec
        oDatos.Ejecutar(Sql, False)

        Mensaje = "Generar Clave de Encriptacion - IDEmpresa : " + sIDEmpresa + " IDSecuencia : " & nIDSec
        GuardarLogEventos(Mensaje)

        ' Prunes immediately so each company keeps at most three sequences.
        BorrarClave(sIDEmpresa)

        GenerarClave = True

Salir:
        On Error GoTo 0
        Exit Function

SErr:
        sError = "ERROR al Generar Clave - " + "IDEmpresa : " + sIDEmpresa + " - " + sError
        GuardarLogEventos(sError)
        GoTo Salir

ErrProc:
        sError = Err.Number & " " & Err.Description
        GoTo SErr
    End Function

    ''' <summary>
    ''' Reads ParSisId 12 as the validity in days. A value of 0 or non-numeric text becomes 180. A
    ''' missing row leaves nPerClave unchanged.
    ''' </summary>
    Private Sub CargarParamTAPunto()
        On Error GoTo SErr

        Dim Sql As String
        Dim TblSQL As DataTable

        Sql = "Select * FROM ParamSistema Where ParSisId = 12"
        TblSQL = oDatos.GetTable(Sql)

        If TblSQL.Rows.Count > 0 Then
            nPerClave = Val(TblSQL.Rows(0).Item("ParSisValor"))

            If nPerClave = 0 Then nPerClave = 180
        End If
Salir:
        On Error GoTo 0
        Exit Sub

SErr:
        sError = "ERROR al Cargar ParamTAPunto - " & Err.Number & " " & Err.Description
        GuardarLogEventos(sError)
        GoTo Salir
    End Sub

    ''' <summary>
    ''' Daily pass. It reloads the period each time, then generates a new key for every state-0 row
    ''' that has expired or been deactivated. It then prunes companies with more than three rows. It
    ''' stops at the first failed generation or when Enabled is cleared.
    ''' </summary>
    Private Function ControlClave() As Boolean
        Dim Sql As String
        Dim TblSQL As DataTable
        Dim TblKey As DataRow

        ControlClave = False
        On Error GoTo SErr

        CargarParamTAPunto()

        If Trim(sCarpeta) = "" Then
            sError = "ERROR Proceso Control de Clave - " + "Falta Especificar Carpeta Claves"
            GuardarLogEventos(sError)
            GoTo Salir
        End If

        oKEK.Carpeta = sCarpeta

        If oKEK.ClaveID = 0 Then
            oKEK.CargarArchivoClave()
        End If

        'Generar Clave por Vencidas.
        Sql = "Select * From ClaveCliente Where (ClaFechaVence <= " + Fto.FechaSQL(Date.Now) + " And ClaActiva =1 And ClaIDEstado =0) Or (ClaActiva =0 And ClaIDEstado =0)"
        TblSQL = oDatos.GetTable(Sql)
        For Each TblKey In TblSQL.Rows
            If GenerarClave(TblKey("EmpId")) = False Then
                GoTo Salir
            End If
            If bEnabled = False Then
                GoTo Salir
            End If
            ' The short pause spaces out database work between companies.
            Thread.Sleep(100)
        Next
        Sql = "Select EmpId, Count(*) Reg From ClaveCliente Group By EmpId Having Count(*) >3"
        TblSQL = oDatos.GetTable(Sql)
        For Each TblKey In TblSQL.Rows
            BorrarClave(TblKey("EmpId"))
            If bEnabled = False Then GoTo Salir
            Thread.Sleep(100)
        Next
        ControlClave = True
Salir:
        On Error GoTo 0
        Exit Function

SErr:
        GuardarLogEventos("ERROR Proceso Control de Clave - " & Err.Number & " " & Err.Description)
        GoTo Salir

    End Function

    ''' <summary>
    ''' Keeps the three newest sequences. Rows come oldest first, and the loop runs Count-3 times
    ''' from index 0, so five rows delete the two oldest.
    ''' </summary>
    Private Sub BorrarClave(ByVal sIDEmpresa As String)
        Dim Sql As String
        Dim TblSQL As DataTable
        Dim TblKey As DataRow
        Dim nCont As Integer
        Dim nReg As Integer
        Dim i As Integer
        Dim Mensaje As String
        Dim Clave As String

        nCont = 0

        On Error GoTo SErr

        Sql = "Select * From ClaveCliente Where EmpId = '" + Replace(sIDEmpresa, "'", "''") + "' Order By ClaIDSecuencia Asc"
        TblSQL = oDatos.GetTable(Sql)
        If TblSQL.Rows.Count > 3 Then
            TblKey = TblSQL.Rows(nCont)
            For nReg = TblSQL.Rows.Count To 4 Step -1
                For i = 1 To 3
                    ' Before each delete, the key columns are overwritten three times with 200
                    ' repeated '1', '2', then '3' characters.
                    Clave = New String(Format(i, "0"), 200)
                    Sql = "UpDate ClaveClienteDato Set CldClaveK = '" + Mid(Clave, 1, 200) + "', CldClaveKEK = '" + Mid(Clave, 1, 200) + "', " +
                          "CldClaveKCT = '" + Mid(Clave, 1, 200) + "', CldClaveKEKCT = '" + Mid(Clave, 1, 200) + "' Where CldEmpId = '" & TblKey("EmpId") & "'" &
                          " And CldIDSecuencia = " & TblKey("ClaIDSecuencia")
                    oDatos.Ejecutar(Sql, False)
                Next
                Sql = "Delete From ClaveClienteDato Where CldEmpId = '" & TblKey("EmpId") & "' And CldIDSecuencia = " & TblKey("ClaIDSecuencia")
                oDatos.Ejecutar(Sql, False)
                Sql = "Delete From ClaveCliente Where EmpId = '" & TblKey("EmpId") & "' And ClaIDSecuencia = " & TblKey("ClaIDSecuencia")
                oDatos.Ejecutar(Sql, False)
                nCont = nCont + 1
                TblKey = TblSQL.Rows(nCont)
            Next nReg
        End If
Salir:
        On Error GoTo 0
        Exit Sub

SErr:
        Mensaje = "ERROR Borrar Clave - " & Err.Number & " " & Err.Description
        GuardarLogEventos(Mensaje)
        GoTo Salir

    End Sub

    ''' <summary>
    ''' Writes the message, cut to 200 characters, as LogEventos type 5. Errors are swallowed
    ''' because this is called from error handlers and must not raise again.
    ''' </summary>
    Public Sub GuardarLogEventos(ByVal Mensaje As String)
        Dim Sql As String

        Try
            Sql = "Insert Into LogEventos (LogFecha, LogHora, LogMensaje,LogIdTipo) Values(" + Fto.FechaSQL(Date.Now) + ",'" + Format(Date.Now, "HH:mm:ss") + "'," + Fto.TextoSQL(Left(Mensaje, 200)) + ",5)"
            oDatos.Ejecutar(Sql, False)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs the control pass once per date, when HHmm is strictly between 405 and 410. That is
    ''' 04:06 to 04:09, so 04:07 (407) qualifies.
    ''' </summary>
    Private Sub tmrControl_Tick() Handles tmrControl.Elapsed
        Dim bControlClave As Boolean
        Dim nHoraActual As Long

        bControlClave = False
        On Error GoTo Salir

        If sFecControl = "" Or Format(Date.Now, "yyyy-MM-dd") <> sFecControl Then
            nHoraActual = Val(Format(Date.Now, "HHmm"))

            If nHoraActual > Val(sHoraProceso) And nHoraActual < Val(sHoraProceso) + 5 Then
                bControlClave = True
                ' Stops the timer during the pass so Elapsed, which can fire on another thread,
                ' cannot start a second pass.
                tmrControl.Enabled = False

                ControlClave()

                ' Recorded even when ControlClave returns False, so the pass is not retried that
                ' day.
                sFecControl = Format(Date.Now, "yyyy-MM-dd")
            End If
        End If

Salir:
        ' Restarts the timer only if this tick stopped it and the object is still enabled. Other
        ' ticks never stopped it.
        If bEnabled And bControlClave Then
            tmrControl.Enabled = True
        End If

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Defaults: process time 04:05, period not yet loaded, no folder, and timer stopped at 60
    ''' seconds.
    ''' </summary>
    Sub New()
        Fto = New Nad2010.NadFormato
        oKEK = New cTArchivoClave
        oMClave = New cTModuloClave
        sFecControl = ""
        sHoraProceso = "0405"
        nPerClave = -1
        sCarpeta = ""
        oKEK.IDArchivo = "SERVER"
        oKEK.ModoLog = cTArchivoClave.TIPO_MODOLOG.RegistroInicioFin
        tmrControl = New System.Timers.Timer
        tmrControl.Enabled = False
        tmrControl.Interval = 60000
    End Sub

    ''' <summary>
    ''' Members that use oKEK expect it to be set, so call this only when finished with the
    ''' instance.
    ''' </summary>
    Public Sub Liberar()
        oKEK = Nothing
    End Sub

End Class

''' <summary>
''' Holds the fixed two-character status codes that ValidarClave puts at the start of its reply.
''' </summary>
Public Class cTModuloClave

    Public Structure TIPO_CODRESPUESTA
        Dim crNOAPROBADO As String
        Dim crAPROBADO As String
        Dim crSIGMENSAJE As String
    End Structure

    Private tCodRESP As TIPO_CODRESPUESTA

    ''' <summary>
    ''' The structure is a value type, so callers get a copy and cannot change the stored codes.
    ''' </summary>
    Public ReadOnly Property CodRESPUESTA() As TIPO_CODRESPUESTA
        Get
            CodRESPUESTA = tCodRESP
        End Get
    End Property

    Sub New()
        tCodRESP.crNOAPROBADO = "00"
        tCodRESP.crAPROBADO = "01"
        tCodRESP.crSIGMENSAJE = "02"
    End Sub
End Class
