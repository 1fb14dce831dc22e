' Manages the key set for the single company ID in sIDEmpresa. CargarClave first purges old unused
' keys. It then reads every ClaveTAPunto row for that company and decrypts each with a
' key-encryption key that the cTArchivoClave helper derives per sequence. The highest-sequence
' non-empty key becomes current. GrabarClave parses a key-exchange message, writes it through the
' file helper and into the table, then either makes it current directly or reloads everything.
' SetConexion and SetCrypAPI must be assigned before loading or saving, and errors wait in sError
' until MSError reads and clears them.
Option Strict Off
Option Explicit On

Public Class cTClienteClave

    Const sIDEmpresa As String = "TSCLIE"
    Private oMClave As New cTModuloClave
    Private oCryp As Nad2010CrypAPI.NadCrypAPI
    Private oDatos As Nad2010Dato.NadAccesoDato
    Private oKEK As New cTArchivoClave
    Private sError As String
    Private sCarpeta As String
    ''' <summary>
    ''' Holds the decrypted rows from the last CargarClave plus keys added by GrabarClave; ClaveKID
    ''' searches it for older sequences.
    ''' </summary>
    Private rsClave As DataTable
    ''' <summary>
    ''' The current key and its sequence; empty and 0 mean no key is loaded, which ClaveK and
    ''' ClaveID report as an error.
    ''' </summary>
    Private sClaveK As String = ""
    Private nClaveID As Long = 0

    Public WriteOnly Property SetConexion As Object
        Set(ByVal value As Object)
            oDatos = value
        End Set
    End Property

    Public WriteOnly Property SetCrypAPI As Object
        Set(ByVal value As Object)
            oCryp = value
            ' The same crypto object goes to the file helper, which uses it when deriving
            ' key-encryption keys.
            oKEK.SetCrypAPI = value
        End Set
    End Property

    Public WriteOnly Property Carpeta As String
        Set(value As String)
            ' Clearing first lets a blank value fall through to CarpetaClave, which only fills an
            ' empty folder; a non-blank "C:\Keys" is stored as "C:\Keys\".
            sCarpeta = ""
            If Trim(value) <> "" Then
                If Mid(value, Len(value), 1) <> "\" Then
                    sCarpeta = value & "\"
                Else
                    sCarpeta = value
                End If
            Else
                CarpetaClave()
            End If
        End Set
    End Property

    Public ReadOnly Property MSError As String
        Get
            MSError = sError
            ' Reading the error clears it, so each message can be read only once.
            sError = ""
        End Get
    End Property

    Private Sub CarpetaClave()

        On Error GoTo Salir

        ' An already chosen folder is kept; if CarpetaUsuario raises, the error is swallowed and
        ' the folder stays empty.
        If sCarpeta <> "" Then Exit Sub

        sCarpeta = CarpetaUsuario()

Salir:
        On Error GoTo 0
    End Sub

    Public Function CargarClave() As Boolean

        Dim nIndex As Integer
        Dim nMaxSecuencia As Long
        Dim sMaxClave As String
        Dim sSql As String
        Dim sClaveKEK As String

        CargarClave = False

        On Error GoTo SErr

        ' Resetting before loading means any failure leaves no current key behind.
        sClaveK = ""
        nClaveID = 0
        rsClave = Nothing

        CarpetaClave()

        oKEK.IDArchivo = sIDEmpresa
        oKEK.Carpeta = sCarpeta

        ' The purge runs before the select, so deleted rows never enter rsClave.
        BorrarClave()

        If Not oKEK.CargarArchivoClave() Then
            sError = oKEK.MSError
            Exit Function
        End If

        sSql = "Select * From ClaveTAPunto " & _
               "Where ClaEmpId = '" & sIDEmpresa & "' " & _
               "Order By ClaIDSecuencia"
        rsClave = oDatos.GetTable(sSql)
        If rsClave.Rows.Count = 0 Then
            sError = "ERROR al Cargar Clave - No Existe Clave en BD para Empresa : " & sIDEmpresa
            GuardarLog(sCarpeta, sError)
            Exit Function
        End If

        sMaxClave = ""
        nMaxSecuencia = 0
        For nIndex = 0 To rsClave.Rows.Count - 1
            sClaveKEK = oKEK.ClaveKEKID(sIDEmpresa, rsClave.Rows(nIndex).Item("ClaIDSecuencia"))
            ' Decryption happens in place, so rsClave holds plain keys afterwards. Example:
            ' sequences 3, 5 and 7 where 7 decrypts to empty leave 5 as current.
            rsClave.Rows(nIndex).Item("ClaClave") = DesencriptarCampo(oCryp, rsClave.Rows(nIndex).Item("ClaClave"), sClaveKEK)
            ' Rows arrive in ascending sequence, and sMaxClave and nMaxSecuencia only advance
            ' when the decrypted key is non-empty.
            If rsClave.Rows(nIndex).Item("ClaIDSecuencia") > nMaxSecuencia And rsClave.Rows(nIndex).Item("ClaClave") <> "" Then
                sMaxClave = rsClave.Rows(nIndex).Item("ClaClave")
                nMaxSecuencia = rsClave.Rows(nIndex).Item("ClaIDSecuencia")
            End If
        Next nIndex
        ' Even with no valid key the function returns True; ClaveK and ClaveID then report that no
        ' key exists.
        If sMaxClave.Trim = "" Then
            sError = "ERROR al Cargar Clave - Las Claves Actuales no son Validas : " & sIDEmpresa
            GuardarLog(sCarpeta, sError)
        End If

        sClaveK = sMaxClave
        nClaveID = nMaxSecuencia

        CargarClave = True

Salir:
        On Error GoTo 0

        Exit Function

SErr:
        ' Any runtime error logs the message and returns False.
        sError = "ERROR al Cargar Clave - " & Err.Number & " " & Err.Description
        GuardarLog(sCarpeta, sError)
        GoTo Salir

    End Function

    Public Function GrabarClave(ByVal IClave As String) As Boolean

        Dim sSql As String
        Dim sClave As String
        Dim sMsgCode As String
        Dim IEstruct As New cTArchivoClave.ESTRUCTURACLAVE
        Dim nSecuencia As Long
        Dim sFechaDes As String
        Dim sFechaVen As String
        Dim sClaveEnc As String
        Dim sClaveBD As String
        Dim rsClaveT As DataTable
        Dim drClave As DataRow

        GrabarClave = False

        On Error GoTo ErrProc

        CarpetaClave()

        ' The first eight characters are a two-character message code and a six-digit sequence,
        ' which are all that is needed to spot a repeat.
        If Len(IClave) < 8 Then
            sError = "Mensaje de Intercambio de Claves Incompleto"
            GoTo Salir
        End If

        sMsgCode = Mid(IClave, 1, 2)

        nSecuencia = Val(Mid(IClave, 3, 6))
        ' A message for the current sequence counts as already stored and succeeds without further
        ' checks.
        If nSecuencia = nClaveID Then
            GrabarClave = True
            GoTo Salir
        End If

        ' The full layout needs 80 characters: version 9-14, algorithm 15-16, key 17-32, encrypted
        ' key 33-64, start date 65-72, expiry 73-80.
        If Len(IClave) < 80 Then
            sError = "Mensaje de Intercambio de Claves Incompleto"
            GoTo Salir
        End If

        With IEstruct
            .IDEmpresa = sIDEmpresa
            .IDSecuencia = nSecuencia
            .Version = Trim(Mid(IClave, 9, 6))
            .IDAlgoritmo = Val(Mid(IClave, 15, 2))
            sClave = Trim(Mid(IClave, 17, 16))
            sClaveEnc = Trim(Mid(IClave, 33, 32))
            sFechaDes = Trim(Mid(IClave, 65, 8))
            sFechaVen = Trim(Mid(IClave, 73, 8))
            ' Eight-digit YYYYMMDD values become YYYY-MM-DD for the file record; the table insert
            ' below keeps the raw form.
            .FechaCreado = Mid(sFechaDes, 1, 4) & "-" & Mid(sFechaDes, 5, 2) & "-" & Mid(sFechaDes, 7, 2)
            .FechaVence = Mid(sFechaVen, 1, 4) & "-" & Mid(sFechaVen, 5, 2) & "-" & Mid(sFechaVen, 7, 2)
            .Clave = sClaveEnc
        End With

        oKEK.IDArchivo = sIDEmpresa
        oKEK.Carpeta = sCarpeta
        ' The file is written first, so a failure here returns False before the table is touched.
        If Not oKEK.GrabarArchivoClave(IEstruct) Then
            sError = oKEK.MSError
            GoTo SErr
        End If

        sSql = "Select * From ClaveTAPunto " & _
               "Where ClaEmpId = '" & sIDEmpresa & "' " & _
               "And ClaIDSecuencia = " & IEstruct.IDSecuencia
        rsClaveT = oDatos.GetTable(sSql)
        ' Only a missing sequence is inserted; an existing row is left as it is.
        If rsClaveT.Rows.Count = 0 Then
            ' The stored value is the plain key encrypted using the message's encrypted-key field;
            ' an empty result aborts.
            sClaveBD = EncriptarCampo(oCryp, sClave, sClaveEnc)
            If Trim(sClaveBD) = "" Then
                sError = "ERROR al Grabar Clave - Falla en Metodo de Encriptacion"
                GoTo SErr
            End If
            sSql = "Insert Into ClaveTAPunto (ClaEmpId,ClaIDSecuencia,ClaFechaCreado,ClaFechaVence,ClaVersion,ClaIDAlgoritmo,ClaClave) " & _
                   "Values('" & sIDEmpresa & "'," & IEstruct.IDSecuencia & ",'" & _
                   Replace(sFechaDes, "'", "''") & "','" & _
                   Replace(sFechaVen, "'", "''") & "','" & _
                   Replace(IEstruct.Version, "'", "''") & "'," & _
                   IEstruct.IDAlgoritmo & ",'" & _
                   Replace(sClaveBD, "'", "''") & "')"
            oDatos.Ejecutar(sSql, False)
        End If

        ' crSIGMENSAJE makes the new key current without reloading, and adds it to rsClave for
        ' ClaveKID. Any other code triggers a full CargarClave, including the purge.
        If sMsgCode = oMClave.CodRESPUESTA.crSIGMENSAJE Then
            ' rsClave is Nothing when no load has succeeded, so the fetched table's schema is
            ' cloned to hold the row.
            If rsClave Is Nothing Then rsClave = rsClaveT.Clone()
            drClave = rsClave.NewRow()
            drClave("ClaIDSecuencia") = nSecuencia
            drClave("ClaClave") = sClave
            rsClave.Rows.Add(drClave)
            sClaveK = sClave
            nClaveID = nSecuencia
            GrabarClave = True
        Else
            ' The result then depends on a full reload.
            If CargarClave() Then
                GrabarClave = True
            End If
        End If

Salir:
        On Error GoTo 0

        Exit Function

SErr:
        GuardarLog(sCarpeta, sError)
        GoTo Salir

ErrProc:
        ' Runtime errors are formatted here and then logged at SErr; explicit failures set sError
        ' and jump straight to SErr.
        sError = "ERROR al Grabar Clave - " & Err.Number & " " & Err.Description
        GoTo SErr

    End Function

    Public Function ClaveK() As String

        ClaveK = ""
        ' Each call clears any pending error, so call MSError before these getters if an earlier
        ' message matters.
        sError = ""

        If sClaveK = "" Then
            sError = "No hay registro de Clave Empresa : " & sIDEmpresa
        Else
            ClaveK = sClaveK
        End If

    End Function

    Public Function ClaveID() As Long

        ClaveID = 0
        sError = ""

        If nClaveID = 0 Then
            sError = "No hay registro de Clave Empresa : " & sIDEmpresa
        Else
            ClaveID = nClaveID
        End If

    End Function

    Public Function ClaveKID(ByVal IDSecuencia As Long) As String

        Dim sClave As String = ""

        On Error GoTo SErr

        ' The current key is served directly.
        If nClaveID = IDSecuencia Then
            sClave = sClaveK
        Else
            If rsClave Is Nothing Then
                sError = "No hay registro de Clave para Empresa : " & sIDEmpresa
                GoTo Salir
            End If
            ' The filter stays set on the default view after the call; for example, asking for 5
            ' while 7 is current finds row 5 here.
            rsClave.DefaultView.RowFilter = "ClaIDSecuencia = " & IDSecuencia
            If rsClave.DefaultView.Count > 0 Then
                sClave = Trim(rsClave.DefaultView(0).Item("ClaClave"))
            End If
        End If

        ' A missing sequence, or one whose key decrypted to empty, yields an empty string with a
        ' message.
        If sClave = "" Then
            sError = "No hay registro de Clave Empresa-Secuencia : " & sIDEmpresa & "-" & IDSecuencia
        End If

Salir:
        ClaveKID = sClave

        On Error GoTo 0

        Exit Function

SErr:
        sError = "ERROR Clave BD - " & Err.Description
        GoTo Salir

    End Function

    Private Sub BorrarClave()

        Dim nCant As Integer
        Dim nIndex As Integer
        Dim nIndex2 As Integer
        Dim sSql As String
        Dim rsClaveT As DataTable
        Dim rsC As DataTable
        ' This local hides the field, so purge errors are logged but never reach MSError.
        Dim sError As String
        Dim sClave As String

        On Error GoTo SErr

        sSql = "Select * From ClaveTAPunto " & _
               "Where ClaEmpId = '" & sIDEmpresa & "' " & _
               "Order By ClaIDSecuencia Asc"
        rsClaveT = oDatos.GetTable(sSql)
        ' With zero or one row nothing is purged, so the newest key always survives.
        If rsClaveT.Rows.Count <= 1 Then
            GoTo Salir
        End If

        nIndex = 0
        ' The loop runs Count-1 times over rows oldest first. It stops at the first key still
        ' referenced in TransPuntoOff, so newer keys survive even when unreferenced.
        For nCant = rsClaveT.Rows.Count To 2 Step -1
            sSql = "Select Count(*) Cant From TransPuntoOff Where TpfIDClave = " & rsClaveT.Rows(nIndex).Item("ClaIDSecuencia")
            rsC = oDatos.GetTable(sSql)
            ' Prefixing "0" makes an empty count read as 0.
            If Val("0" & rsC.Rows(0).Item("Cant")) > 0 Then
                Exit For
            End If
            ' Before deletion the stored key is overwritten three times with 200 copies of "1",
            ' then "2", then "3".
            For nIndex2 = 1 To 3
                sClave = New String(Format(nIndex2, "0"), 200)
                sSql = "UpDate ClaveTAPunto " & _
                       "Set ClaClave = '" & Mid(sClave, 1, 200) & "' " & _
                       "Where ClaEmpId = '" & rsClaveT.Rows(nIndex).Item("ClaEmpId") & "' " & _
                       "And ClaIDSecuencia = " & rsClaveT.Rows(nIndex).Item("ClaIDSecuencia")
                oDatos.Ejecutar(sSql, False)
            Next nIndex2
            sSql = "Delete From ClaveTAPunto " & _
                   "Where ClaEmpId = '" & rsClaveT.Rows(nIndex).Item("ClaEmpId") & "' " & _
                   "And ClaIDSecuencia = " & rsClaveT.Rows(nIndex).Item("ClaIDSecuencia")
            oDatos.Ejecutar(sSql, False)
            ' The matching entry is also removed through the file helper.
            oKEK.BorrarArchivoClave(rsClaveT.Rows(nIndex).Item("ClaEmpId"), rsClaveT.Rows(nIndex).Item("ClaIDSecuencia"))
            nIndex = nIndex + 1
        Next nCant

Salir:
        On Error GoTo 0

        Exit Sub

SErr:
        sError = "ERROR al Borrar Clave - " & Err.Number & " " & Err.Description
        GuardarLog(sCarpeta, sError)
        GoTo Salir

    End Sub

    Sub New()
        ' The file helper is set to its no-logging mode.
        oKEK.ModoLog = cTArchivoClave.TIPO_MODOLOG.SinRegistro
        sCarpeta = ""
    End Sub

    Public Sub Liberar()
        ' After this, any call that reaches oKEK raises and ends in that method's error handler.
        oKEK = Nothing
        rsClave = Nothing
    End Sub

End Class
