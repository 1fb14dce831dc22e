Imports System.IO
Imports Nad2010CrypAPI
Imports Nad2010Dato
Imports Nad2010

''' <summary>
''' Keeps one company's communication keys in memory and in the ClaveTAPunto table. Before any other
''' call, set SetUdlConexion and call IniciarConexionBD. CargarClave and GrabarClave also need
''' SetCrypAPI, IDEmpresa and Carpeta. The members oDatos, oKEK and the key cache are shared by
''' every method here.
''' </summary>
Public Class cTServerClave

    Private Const ApNombre As String = "TAPuntoGClave"
    Private Const PassCon As String = "<password-conexion>"

    Private Fto As New NadFormato
    ''' <summary>
    ''' Supplies the CodRESPUESTA codes that start every reply and that GrabarClave compares against
    ''' the operation field.
    ''' </summary>
    Private oMClave As New cTModuloClave

    ''' <summary>
    ''' Reused by CargarClave, GrabarClave and BorrarClave. Its IDArchivo and Carpeta are reassigned
    ''' before each load or save.
    ''' </summary>
    Private oKEK As New cTArchivoClave   'Gestiona la clave KEK de la Empresa
    Private oCryp As NadCrypAPI       'Objeto de Encriptacion/DesEncriptacion File y Campo a nivel de archivo 
    ''' <summary>
    ''' Stays Nothing until IniciarConexionBD runs; every query here, including logging, goes
    ''' through it.
    ''' </summary>
    Private oDatos As NadAccesoDato
    Private UdlConexion As String = ""

    Private sIDEmpresa As String  'Empresa Actual
    Private sError As String
    Private sCarpeta As String = "" 'Parametro Carpeta Clave.

    ''' <summary>
    ''' After CargarClave, ClaTAPClave in each row holds the decrypted key, not the stored
    ''' ciphertext. GrabarClave may also append rows that carry only the sequence and key columns.
    ''' </summary>
    Private dtClave As DataTable 'Refleja toda la Clave de la Empresa
    Private sClaveK As String = ""
    ''' <summary>
    ''' Zero means no active key. ClaveID and ClaveK report an error in that state.
    ''' </summary>
    Private nClaveID As Long = 0  'ID Clave Activa

    Public WriteOnly Property SetUdlConexion() As String
        Set(ByVal value As String)
            UdlConexion = value
        End Set
    End Property
    ''' <summary>
    ''' The same crypto object goes to oKEK, so key-file handling and field encryption here use one
    ''' instance.
    ''' </summary>
    Public WriteOnly Property SetCrypAPI() As Object
        Set(ByVal value As Object)
            oCryp = value
            oKEK.SetCrypAPI = value
        End Set
    End Property
    Public Property IDEmpresa() As Object
        Set(ByVal value As Object)
            sIDEmpresa = CStr(value)
        End Set
        Get
            Return sIDEmpresa
        End Get
    End Property
    ''' <summary>
    ''' A blank value clears the folder, so CargarClave, GrabarClave and ValidarClave then fail at
    ''' their folder check. A non-blank value is normalised by CarpetaClave.
    ''' </summary>
    Public WriteOnly Property Carpeta() As Object
        Set(ByVal value As Object)
            sCarpeta = ""
            If Trim(value) <> "" Then
                sCarpeta = Trim(value)
                CarpetaClave()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reading the message also clears it, so a second read returns an empty string.
    ''' </summary>
    Public ReadOnly Property MSError() As String
        Get
            MSError = sError
            sError = ""
        End Get
    End Property
    ''' <summary>
    ''' Strips one trailing backslash, creates the folder if Dir$ finds nothing, then appends
    ''' exactly one backslash; "C:\Claves\" becomes "C:\Claves\" again. The error label is also the
    ''' normal fall-through, so the backslash is appended even when MkDir fails.
    ''' </summary>
    Private Sub CarpetaClave()
        On Error GoTo SErr

        If sCarpeta = "" Then Exit Sub
        If Mid$(sCarpeta, Len(sCarpeta), 1) = "\" Then sCarpeta = Mid$(sCarpeta, 1, Len(sCarpeta) - 1)
        If Trim(Dir$(sCarpeta, FileAttribute.Directory)) = "" Then MkDir(sCarpeta)

SErr:
        sCarpeta = sCarpeta & "\"
        On Error GoTo 0

    End Sub
    ''' <summary>
    ''' Returns True with the reply in IRespuesta. On failure it returns False and sets IRespuesta
    ''' to crNOAPROBADO plus the first 200 characters of the error. The request must be at least 35
    ''' characters long.
    ''' </summary>
    Public Function ValidarClave(ByVal ICliente As String, ByRef IRespuesta As String) As Boolean
        Dim oClave As New cTArchivoClave
        Dim sClaveKCT, sClaveKEKCT, sClaveKEK, sQuery, sMensaje As String
        Dim dtClave As DataTable
        Dim nIDSecuenciaCliente As Long

        ValidarClave = False

        Try
            IRespuesta = ""
            If Trim(sCarpeta) = "" Then Throw New Exception("Falta Especificar Carpeta Claves STG")
            If Len(ICliente) < 35 Then Throw New Exception("Mensaje Inicio Sesion Incompleto")

            ' Characters 31-36 carry the client's current sequence, so "000012" gives 12.
            ' Non-numeric text gives 0, which matches every stored key.
            nIDSecuenciaCliente = Val(Mid$(ICliente, 31, 6))

            ' This sequence gets a fixed approved reply padded with 68 zeros, without any database
            ' or key-file access.
            If nIDSecuenciaCliente = 999999 Then
                sMensaje = oMClave.CodRESPUESTA.crAPROBADO & "99999901000103" & "".PadLeft(68, "0")

            Else
                ' Picks keys newer than the client's, oldest first, and only the first row is
                ' sent. Each row's own ClaTAPEmpId decides which key file is read.
                sQuery = "Select * From ClaveTAPunto Where ClaTAPIDSecuencia > " & nIDSecuenciaCliente & " Order By ClaTAPIDSecuencia"
                dtClave = oDatos.GetTable(sQuery)
                If dtClave.Rows.Count > 0 Then

                    ' A separate cTArchivoClave is used here so the state of oKEK for the current
                    ' company is left untouched.
                    oClave.SetCrypAPI = oCryp
                    oClave.IDArchivo = dtClave.Rows(0)("ClaTAPEmpId")
                    oClave.Carpeta = sCarpeta
                    If oClave.CargarArchivoClave() = False Then Throw New Exception("No se pudo Acceder a Informacion de Claves")

                    ' The KEK is looked up per company and sequence, then decrypts the two
                    ' transport fields of that same row.
                    sClaveKEK = Trim(oClave.ClaveKEKID(dtClave.Rows(0)("ClaTAPEmpId"), dtClave.Rows(0)("ClaTAPIDSecuencia")))
                    sClaveKCT = Trim(DesencriptarCampo(oCryp, dtClave.Rows(0)("ClaTAPClaveKCT"), sClaveKEK))
                    sClaveKEKCT = Trim(DesencriptarCampo(oCryp, dtClave.Rows(0)("ClaTAPClaveKEKCT"), sClaveKEK))
                    If sClaveKEK = "" Or sClaveKCT = "" Or sClaveKEKCT = "" Then Throw New Exception("No se pudo Acceder a la Informacion de Claves")

                    ' A single remaining row means this is the last key (crAPROBADO); more rows
                    ' send crSIGMENSAJE to signal that newer keys remain.
                    If dtClave.Rows.Count = 1 Then
                        sMensaje = oMClave.CodRESPUESTA.crAPROBADO
                    Else
                        sMensaje = oMClave.CodRESPUESTA.crSIGMENSAJE
                    End If

                    ' The layout is the code, a six-digit sequence, the version, a two-digit
                    ' algorithm, KCT, KEKCT, then the creation and expiry dates as yyyyMMdd.
                    ' Sequence 12 with algorithm 3 gives "000012" and "03".
                    sMensaje = sMensaje & Format(dtClave.Rows(0)("ClaTAPIDSecuencia"), "000000") _
                        & dtClave.Rows(0)("ClaTAPVersion") & Format(dtClave.Rows(0)("ClaTAPIDAlgoritmo"), "00") & sClaveKCT & sClaveKEKCT
                    sMensaje = sMensaje _
                        & Format(dtClave.Rows(0)("ClaTAPFechaCreado"), "yyyyMMdd") & Format(dtClave.Rows(0)("ClaTAPFechaVence"), "yyyyMMdd")

                Else
                    ' With no newer key, the client's own sequence is echoed back as six digits.
                    sMensaje = oMClave.CodRESPUESTA.crAPROBADO & Format(nIDSecuenciaCliente, "000000")
                End If
            End If

            IRespuesta = sMensaje
            ValidarClave = True

        Catch ex As Exception
            ' The base exception's message is used unless it is empty.
            sError = "ERROR al Validar Clave - " & IIf(ex.GetBaseException().Message = "", ex.Message, ex.GetBaseException().Message)
            IRespuesta = oMClave.CodRESPUESTA.crNOAPROBADO & Mid$(sError, 1, 200)
            GuardarLogEventos(sError)

        Finally
            oClave = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when at least one row exists for the company and the key file loaded. Old
    ''' keys are pruned first, then every remaining row is decrypted into dtClave.
    ''' </summary>
    Public Function CargarClave() As Boolean
        Dim sQuery As String = ""
        Dim sClaveKEK As String
        Dim drClave As DataRow

        CargarClave = False

        On Error GoTo ErrProc

        ' Cleared first so that a failed load never leaves an earlier company's key active.
        sClaveK = ""
        nClaveID = 0
        dtClave = Nothing

        If Trim(sCarpeta) = "" Then
            sError = "Falta Especificar Carpeta Claves"
            GoTo SErr
        End If

        oKEK.IDArchivo = sIDEmpresa
        oKEK.Carpeta = sCarpeta

        ' Pruning runs before the read, so dtClave holds only the keys that survived.
        BorrarClave()

        If oKEK.CargarArchivoClave = False Then
            sError = oKEK.MSError
            GoTo Salir
        End If

        sQuery = "Select * From ClaveTAPunto Where ClaTAPEmpId = '" & EscaparTexto(sIDEmpresa) & "' Order By ClaTAPIDSecuencia"
        dtClave = oDatos.GetTable(sQuery)
        If dtClave.Rows.Count = 0 Then
            sError = "ERROR Cargar Clave - No Existe Clave en BD para Empresa : " & sIDEmpresa
            GuardarLogEventos(sError)
            GoTo Salir

        Else
            Dim sClave As String = ""                 'Clave Secreta de Comunicaccion
            Dim nClave As Long = 0                    'ID Clave de Secreta Comunicacion

            'Descifrar Campos
            For Each drClave In dtClave.Rows
                sClaveKEK = oKEK.ClaveKEKID(sIDEmpresa, drClave("ClaTAPIDSecuencia"))
                ' The decrypted value overwrites the column only in the DataTable; nothing is
                ' written back to the database.
                drClave("ClaTAPClave") = DesencriptarCampo(oCryp, drClave("ClaTAPClave"), sClaveKEK)

                'Buscar Clave de Secreta de Comunicacion Vigente
                If drClave("ClaTAPIDSecuencia") > nClave And Trim(drClave("ClaTAPClave")) <> "" Then
                    sClave = drClave("ClaTAPClave")
                    nClave = drClave("ClaTAPIDSecuencia")
                End If
            Next

            sClaveK = sClave
            nClaveID = nClave

        End If
        CargarClave = True

        '==================================================================
Salir:
        On Error GoTo 0
        Exit Function

SErr:
        GuardarLogEventos(sError)
        GoTo Salir

ErrProc:
        sError = "ERROR Cargar Clave - " & Err.Number & " " & Err.Description
        GoTo SErr

    End Function
    ''' <summary>
    ''' IClave is a fixed layout: 1-2 operation, 3-8 sequence, 9-14 version, 15-16 algorithm, 17-32
    ''' key, 33-64 KEK, 65-80 KCT, 81-112 KEKCT, 113-120 creation, 121-128 expiry.
    ''' </summary>
    Public Function GrabarClave(ByVal IClave As String) As Boolean
        Dim dtClave As DataTable    'Datos Por Clave (se leera el que tenga el estatus mayor = estatus vigente)
        Dim sQuery As String
        Dim sOperacion, sClave, sClaveKEK, sClaveKCT, sClaveKEKCT As String
        Dim nSecuencia As Long
        Dim sClaveCript, sClaveKCTCript, sClaveKEKCTCript As String
        Dim oClave As cTArchivoClave.ESTRUCTURACLAVE
        Dim drClave As DataRow

        GrabarClave = False

        On Error GoTo ErrProc

        If Trim(sCarpeta) = "" Then
            sError = "Falta Especificar Carpeta Claves"
            GoTo SErr
        End If

        If Len(IClave) < 8 Then
            sError = "Mensaje de Intercambio de Claves Incompleto"
            GoTo SErr
        End If
        sOperacion = Mid$(IClave, 1, 2)
        nSecuencia = Val(Mid$(IClave, 3, 6))

        'Si la Clave mandada es la misma, simplemente marcar OK
        If nSecuencia = nClaveID Then
            GrabarClave = True
            GoTo Salir
        End If

        If Len(IClave) < 128 Then
            sError = "Mensaje de Intercambio de Claves Incompleto"
            GoTo Salir
        End If

        oClave.IDEmpresa = sIDEmpresa
        oClave.IDSecuencia = nSecuencia
        oClave.Version = Trim(Mid$(IClave, 9, 6))
        oClave.IDAlgoritmo = Val(Mid$(IClave, 15, 2))
        sClave = Trim(Mid$(IClave, 17, 16))
        sClaveKEK = Trim(Mid$(IClave, 33, 32))
        sClaveKCT = Trim(Mid$(IClave, 65, 16))
        sClaveKEKCT = Trim(Mid$(IClave, 81, 32))
        Dim sCreado = Trim(Mid$(IClave, 113, 8))
        Dim sVence = Trim(Mid$(IClave, 121, 8))
        ' Eight digits in yyyyMMdd form are rearranged to yyyy-MM-dd for the key file; the
        ' database insert keeps the raw eight digits.
        oClave.FechaCreado = Mid$(sCreado, 1, 4) & "-" & Mid$(sCreado, 5, 2) & "-" & Mid$(sCreado, 7, 2)
        oClave.FechaVence = Mid$(sVence, 1, 4) & "-" & Mid$(sVence, 5, 2) & "-" & Mid$(sVence, 7, 2)
        ' The KEK goes into the key file, while the database stores the three key fields encrypted
        ' under that KEK.
        oClave.Clave = sClaveKEK

        oKEK.IDArchivo = sIDEmpresa
        oKEK.Carpeta = sCarpeta

        ' The file is written before the database, so a failed file write inserts no row.
        If oKEK.GrabarArchivoClave(oClave) = False Then
            sError = oKEK.MSError
            GoTo Salir
        End If

        sQuery = "Select * From ClaveTAPunto " _
            & "Where ClaTAPEmpId = '" & EscaparTexto(sIDEmpresa) & "' And ClaTAPIDSecuencia = " & oClave.IDSecuencia
        dtClave = oDatos.GetTable(sQuery)
        'Si No existe BD, grabarlo
        If dtClave.Rows.Count() = 0 Then
            'Encriptar Campos
            sClaveCript = EncriptarCampo(oCryp, sClave, sClaveKEK)
            sClaveKCTCript = EncriptarCampo(oCryp, sClaveKCT, sClaveKEK)
            sClaveKEKCTCript = EncriptarCampo(oCryp, sClaveKEKCT, sClaveKEK)
            ' A blank ciphertext for any field stops the save before the insert.
            If Trim(sClaveCript) = "" Or Trim(sClaveKCTCript) = "" Or Trim(sClaveKEKCTCript) = "" Then
                sError = "ERROR Grabar Clave - Falla en Metodo de Encriptacion"
                GoTo SErr
            End If

            sQuery = "Insert Into ClaveTAPunto " _
                & "(ClaTAPEmpId,ClaTAPIDSecuencia,ClaTAPFechaCreado,ClaTAPFechaVence,ClaTAPVersion,ClaTAPIDAlgoritmo,ClaTAPClave,ClaTAPClaveKCT,ClaTAPClaveKEKCT) " _
                & "Values(" & "'" & EscaparTexto(sIDEmpresa) & "'," & oClave.IDSecuencia _
                & ",'" & EscaparTexto(sCreado) & "','" & EscaparTexto(sVence) _
                & "','" & EscaparTexto(oClave.Version) & "'," & oClave.IDAlgoritmo & ",'" & EscaparTexto(sClaveCript) _
                & "','" & EscaparTexto(sClaveKCTCript) & "','" & EscaparTexto(sClaveKEKCTCript) & "')"
            ' The insert runs only when the company and sequence pair is new, so a resent key
            ' rewrites the file but leaves the existing row as it is.
            oDatos.Ejecutar(sQuery, False)
        End If

        ' crSIGMENSAJE adds the key to memory and makes it active without a reload. Any other
        ' operation reloads through CargarClave, which also prunes old keys.
        Select Case sOperacion
            Case oMClave.CodRESPUESTA.crSIGMENSAJE
                'Sin Recargar: la Clave nueva se agrega a las Claves en Memoria
                If Me.dtClave Is Nothing Then Me.dtClave = dtClave.Clone()
                drClave = Me.dtClave.NewRow()
                drClave("ClaTAPIDSecuencia") = nSecuencia
                drClave("ClaTAPClave") = sClave
                Me.dtClave.Rows.Add(drClave)
                sClaveK = sClave
                nClaveID = nSecuencia
                GrabarClave = True
            Case Else
                'Recargar Clave 
                If CargarClave() Then GrabarClave = True
        End Select

        '==================================================================
Salir:
        On Error GoTo 0
        Exit Function

SErr:
        GuardarLogEventos(sError)
        GoTo Salir

ErrProc:
        sError = "ERROR Grabar Clave - " & Err.Number & " " & Err.Description
        GoTo SErr

    End Function
    ''' <summary>
    ''' Clears any pending error, then returns an empty string with an error set when no key is
    ''' active.
    ''' </summary>
    Public Function ClaveK() As String
        ClaveK = ""
        sError = ""

        If sClaveK = "" Then
            sError = "No hay registro de Clave Empresa : " & sIDEmpresa
            Exit Function
        End If

        ClaveK = sClaveK
    End Function
    Public Function ClaveID() As Long
        ClaveID = 0
        sError = ""
        If nClaveID = 0 Then
            sError = "No hay registro de Clave Empresa : " & sIDEmpresa
            Exit Function
        End If

        ClaveID = nClaveID
    End Function
    ''' <summary>
    ''' The active sequence is answered from sClaveK; other sequences are found by filtering
    ''' dtClave. Sequence 6 uses the filter "ClaTAPIDSecuencia = 6".
    ''' </summary>
    Public Function ClaveKID(ByVal IDSecuencia As Long) As String
        Dim sClave As String = ""

        On Error GoTo SErr

        If nClaveID = IDSecuencia Then
            sClave = sClaveK
        Else
            If dtClave Is Nothing Then
                sError = "No hay registro de Clave para Empresa : " & sIDEmpresa
                GoTo Salir
            End If

            ' The RowFilter stays set on dtClave's DefaultView after this call.
            dtClave.DefaultView.RowFilter = "ClaTAPIDSecuencia = " & IDSecuencia
            If dtClave.DefaultView.Count > 0 Then
                sClave = Trim(dtClave.DefaultView(0)("ClaTAPClave"))
            End If
        End If
        If sClave = "" Then
            sError = "No hay registro de Clave Empresa-Secuencia : " & sIDEmpresa & "-" & CStr(IDSecuencia)
        End If

Salir:
        ClaveKID = sClave
        On Error GoTo 0
        Exit Function
SErr:
        sError = "ERROR Clave BD - " & Err.Description
        GoTo Salir

    End Function

    ''' <summary>
    ''' Deletes keys from the oldest upward while more than nMinCant remain. It stops at the first
    ''' key still referenced, so newer keys behind it are kept too.
    ''' </summary>
    Private Sub BorrarClave()
        Dim sQuery, sMensaje, sCampo As String
        Dim dtClave, dtTrans, dtTransST As DataTable

        On Error GoTo SErr

        If Trim(sCarpeta) = "" Then
            sError = "Falta Especificar Carpeta Claves"
            GoTo SErr
        End If

        Dim dRW As DataRow
        Dim nCant, nMinCant As Integer
        Dim nC As Integer = 0

        ' SERVER keeps at least three keys; any other company keeps at least one.
        If sIDEmpresa = "SERVER" Then
            nMinCant = 3    'Se requiere Minimo 3 Claves OK y con 1 de despeje
        Else
            nMinCant = 1    'Se requiere Minimo 1 Clave para Servicio SWTap
        End If

        sQuery = "Select * From ClaveTAPunto Where ClaTAPEmpId = '" & EscaparTexto(sIDEmpresa) & "' Order By ClaTAPIDSecuencia Asc"
        dtClave = oDatos.GetTable(sQuery)
        ' At or below the minimum there is nothing to prune.
        If dtClave.Rows.Count <= nMinCant Then GoTo Salir

        nC = 0
        nCant = dtClave.Rows.Count
        dRW = dtClave.Rows(nC)
        While nCant > nMinCant '(la ultima clave existente NO SE BORRA NUNCA)
            If sIDEmpresa = "SERVER" Then
                'Verificar si la Clave K Aun Tiene Lotes Activos que Conciliar (TransPunto)
                sQuery = "Select Count(*) Cant From TransPunto " & _
                    "Where TpoIDClave = " & dRW("ClaTAPIDSecuencia") & _
                    " And (TpoAprobado =1 Or (TpoAprobado =0 And TpoReverso =1)) And TpoLote = 0"
                dtTrans = oDatos.GetTable(sQuery)
                ' A count above zero ends the whole pruning pass, not just this row.
                If Val("0" & dtTrans.Rows(0)("Cant")) > 0 Then Exit While

                'Idem para TransPuntoST
                sQuery = "Select Count(*) Cant From TransPuntoST " & _
                    "Where TpsIDClave = " & dRW("ClaTAPIDSecuencia") & _
                    " And (TpsAprobado =1 Or (TpsAprobado =0 And TpsReverso =1)) And TpsLote = 0"
                dtTransST = oDatos.GetTable(sQuery)
                If Val("0" & dtTransST.Rows(0)("Cant")) > 0 Then Exit While

                'Verificar si la Clave K Aun Tiene Operaciones de Personalizacion de Claves de Cliente Activos
                sQuery = "Select Count(*) Cant From ClaveClienteDato " & _
                    "Where CldIDClave = " & dRW("ClaTAPIDSecuencia")
                dtTrans = oDatos.GetTable(sQuery)

                If Val("0" & dtTrans.Rows(0)("Cant")) > 0 Then
                    Exit While

                End If
            Else

                sQuery = "Select Count(*) Cant From TransPunto " & _
                    "Where TpoIDClave = " & dRW("ClaTAPIDSecuencia") & _
                    " And (TpoAprobado =1 Or (TpoAprobado =0 And TpoReverso =1)) And TpoLote = 0"
                dtTrans = oDatos.GetTable(sQuery)
                If Val("0" & dtTrans.Rows(0)("Cant")) > 0 Then Exit While
            End If

            ' Before the delete, the key column is overwritten three times with 200 copies of "1",
            ' "2" and then "3".
            For i As Integer = 1 To 3
                sCampo = New String(CChar(Format$(i, "0")), 200)
                sQuery = "UpDate ClaveTAPunto Set ClaTAPClave = '" & Mid$(sCampo, 1, 200) & _
                        "' Where ClaTAPEmpId = '" & EscaparTexto(dRW("ClaTAPEmpId")) & "' And ClaTAPIDSecuencia = " & dRW("ClaTAPIDSecuencia")
                oDatos.Ejecutar(sQuery, False)
            Next

            sQuery = "Delete From ClaveTAPunto " & _
                "Where ClaTAPEmpId = '" & EscaparTexto(dRW("ClaTAPEmpId")) & "' And ClaTAPIDSecuencia = " & dRW("ClaTAPIDSecuencia")
            oDatos.Ejecutar(sQuery, False)
            ' Also removes that sequence's KEK from the company key file.
            oKEK.BorrarArchivoClave(dRW("ClaTAPEmpId"), dRW("ClaTAPIDSecuencia"))

            ' Moves to the next older row; nCant tracks how many rows would remain.
            nC += 1
            dRW = dtClave.Rows(nC)
            nCant -= 1
        End While

Salir:
        On Error GoTo 0
        Exit Sub
SErr:
        sMensaje = "ERROR Borrar Clave - " & Err.Number & " " & Err.Description
        GuardarLogEventos(sMensaje)
        GoTo Salir

    End Sub
    ''' <summary>
    ''' Writes log type 5 with the message cut to 200 characters. Errors are ignored, so logging
    ''' never raises an error.
    ''' </summary>
    Public Sub GuardarLogEventos(ByVal Mensaje As String)
        On Error Resume Next
        Dim sQuery As String

        sQuery = "Insert Into LogEventos (LogFecha, LogHora, LogMensaje,LogIdTipo) " _
            & "Values(" & Fto.FechaSQL(Now) & ",'" & Format$(Now, "HH:mm:ss") _
            & "'," & Fto.TextoSQL(Left(Mensaje, 200)) & ",5)"
        oDatos.Ejecutar(sQuery, False)
        On Error GoTo 0
    End Sub

    '===================================== UTILIDADES ==================================================    
    Private Function EscaparTexto(ByVal Valor As Object) As String
        ' Doubles single quotes for SQL string literals; Nothing becomes an empty string.
        Return Replace(Convert.ToString(Valor), "'", "''")
    End Function
    ''' <summary>
    ''' The log mode is set on oKEK once, when the object is built.
    ''' </summary>
    Public Sub New()
        oKEK.ModoLog = cTArchivoClave.TIPO_MODOLOG.RegistroInicioFin
    End Sub
    ''' <summary>
    ''' After this, oKEK, dtClave and oDatos are all Nothing.
    ''' </summary>
    Public Sub Liberar()
        If Not IsNothing(oDatos) Then oDatos.CerrarConexion()

        oKEK = Nothing
        dtClave = Nothing

        oDatos = Nothing

    End Sub
    Public Sub IniciarConexionBD()

        Try
            ' The object is created before the string check, so oDatos is not Nothing even when
            ' the connection string is blank.
            oDatos = New NadAccesoDato
            If UdlConexion.Trim() = "" Then Throw New Exception("String de Conexion está Vacio")
            oDatos.AplicacionNombre = ApNombre
            oDatos.PassConexion = PassCon
            oDatos.ArchivoConexion = UdlConexion
            oDatos.MultipleActiveDataReader = True
            oDatos.ControlConcurrencia = True
            oDatos.Conectar()

        Catch ex As Exception
            sError = "Error TAP Gestion de Clave Iniciar BD - " & ex.GetBaseException.Message
            GuardarLogEventos(sError)
        End Try
    End Sub

End Class
