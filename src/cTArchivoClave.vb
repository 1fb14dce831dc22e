''' <summary>
''' Gestiona la clave KEK de la empresa: un archivo de clave por empresa y secuencia en la
''' carpeta de claves, protegido por el objeto de encriptacion (SetCrypAPI).
''' </summary>
Public Class cTArchivoClave

    ''' <summary>
    ''' These are the fields of one key file, in the order GrabarArchivoClave joins them with tabs
    ''' and CargarArchivoClave splits them back, so none of them may contain a tab.
    ''' </summary>
    Public Structure ESTRUCTURACLAVE
        Dim IDEmpresa As String
        Dim IDSecuencia As Long
        Dim Version As String
        Dim IDAlgoritmo As Integer
        Dim FechaCreado As String
        Dim FechaVence As String
        Dim Clave As String
    End Structure

    ''' <summary>
    ''' RegistroInicioFin makes Registrar append each start and end line to TAPuntoGClave.log in
    ''' Carpeta; SinRegistro writes nothing.
    ''' </summary>
    Public Enum TIPO_MODOLOG
        SinRegistro = 0
        RegistroInicioFin = 1
    End Enum

    Private oCryp As Nad2010CrypAPI.NadCrypAPI
    Private sError As String = ""
    ''' <summary>
    ''' ClaveID and ClaveKEK read the last entry, which is the highest sequence; only
    ''' CargarArchivoClave fills this list.
    ''' </summary>
    Private lClaves As New List(Of ESTRUCTURACLAVE)   'Claves cargadas, por secuencia ascendente

    Public Property IDArchivo As String = ""
    Public Property Carpeta As String = ""
    Public Property ModoLog As TIPO_MODOLOG = TIPO_MODOLOG.SinRegistro

    ''' <summary>
    ''' This must be set before loading or saving, as both go through it. The value is stored as
    ''' NadCrypAPI, so a value of another type fails on assignment.
    ''' </summary>
    Public WriteOnly Property SetCrypAPI As Object
        Set(ByVal value As Object)
            oCryp = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the last error and clears it, so a second read gives "" until another failure.
    ''' </summary>
    Public ReadOnly Property MSError As String
        Get
            MSError = sError
            sError = ""
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds lClaves from every IDArchivo_*.kek file in Carpeta, each decrypted by oCryp and
    ''' split into seven tab fields. Zero files gives False with a message. Any error (missing
    ''' folder, unreadable file, fewer than seven fields) empties the list and gives False, so a
    ''' partial load is never kept.
    ''' </summary>
    Public Function CargarArchivoClave() As Boolean
        Dim sArchivo As String
        Dim aCampos() As String
        Dim KEY As ESTRUCTURACLAVE

        CargarArchivoClave = False

        On Error GoTo SErr

        Registrar("Inicio Cargar Archivo Clave - " & IDArchivo)
        lClaves.Clear()

        ' IDArchivo 000001 matches 000001_000002.kek. The sequence is taken from the file's own
        ' second field, not from its name.
        For Each sArchivo In IO.Directory.GetFiles(Carpeta, IDArchivo & "_*.kek")
            aCampos = Split(oCryp.DesencriptarArchivo(sArchivo), vbTab)
            ' KEY is a structure, so each Add stores a copy, and reusing KEY across files is
            ' harmless. Val gives 0 for a non-numeric field.
            KEY.IDEmpresa = aCampos(0)
            KEY.IDSecuencia = Val(aCampos(1))
            KEY.Version = aCampos(2)
            KEY.IDAlgoritmo = Val(aCampos(3))
            KEY.FechaCreado = aCampos(4)
            KEY.FechaVence = aCampos(5)
            KEY.Clave = aCampos(6)
            lClaves.Add(KEY)
        Next
        ' GetFiles gives no set order, so the sort puts the highest sequence last for ClaveID and
        ' ClaveKEK.
        lClaves.Sort(Function(a, b) a.IDSecuencia.CompareTo(b.IDSecuencia))

        If lClaves.Count = 0 Then
            sError = "No Existe Archivo/s de Clave en Disco - Empresa : " & IDArchivo
        Else
            CargarArchivoClave = True
        End If

' Both the normal path and SErr reach this point, so the end line is logged even after an error.
Salir:
        Registrar("Fin Cargar Archivo Clave - " & IDArchivo)
        On Error GoTo 0
        Exit Function

SErr:
        lClaves.Clear()
        sError = "ERROR al Cargar Archivo Clave - " & Err.Number & " " & Err.Description
        GoTo Salir

    End Function

    ''' <summary>
    ''' Writes one encrypted file named by company and sequence. It leaves lClaves alone, so ClaveID
    ''' and ClaveKEK see the new key only after CargarArchivoClave runs again.
    ''' </summary>
    Public Function GrabarArchivoClave(ByVal KEY As ESTRUCTURACLAVE) As Boolean
        GrabarArchivoClave = False

        On Error GoTo SErr

        Registrar("Inicio Grabar Archivo Clave - " & KEY.IDEmpresa & "-" & KEY.IDSecuencia)
        oCryp.EncriptarArchivo(NombreArchivo(KEY.IDEmpresa, KEY.IDSecuencia), Join({KEY.IDEmpresa, CStr(KEY.IDSecuencia), KEY.Version,
                               CStr(KEY.IDAlgoritmo), KEY.FechaCreado, KEY.FechaVence, KEY.Clave}, vbTab))
        GrabarArchivoClave = True

Salir:
        Registrar("Fin Grabar Archivo Clave - " & KEY.IDEmpresa & "-" & KEY.IDSecuencia)
        On Error GoTo 0
        Exit Function

SErr:
        sError = "ERROR al Grabar Archivo Clave - " & Err.Number & " " & Err.Description
        GoTo Salir

    End Function

    ''' <summary>
    ''' Deletes one key file and leaves lClaves unchanged. IO.File.Delete throws nothing for a
    ''' missing file, so that case returns True, while a missing folder goes to SErr.
    ''' </summary>
    Public Function BorrarArchivoClave(ByVal IDEmpresa As String, ByVal IDSecuencia As Long) As Boolean
        BorrarArchivoClave = False

        On Error GoTo SErr

        Registrar("Borrar Archivo Clave - " & IDEmpresa & "-" & IDSecuencia)
        IO.File.Delete(NombreArchivo(IDEmpresa, IDSecuencia))
        BorrarArchivoClave = True
        Exit Function

SErr:
        sError = "ERROR al Borrar Archivo Clave - " & Err.Number & " " & Err.Description
        On Error GoTo 0
    End Function

    Public Function ClaveID() As Long
        ClaveID = 0
        ' With sequences 1 and 3 loaded this returns 3; 0 means nothing is loaded.
        If lClaves.Count > 0 Then ClaveID = lClaves(lClaves.Count - 1).IDSecuencia
    End Function

    Public Function ClaveKEK() As String
        ClaveKEK = ""
        If lClaves.Count > 0 Then ClaveKEK = lClaves(lClaves.Count - 1).Clave
    End Function

    Public Function ClaveKEKID(ByVal IDEmpresa As String, ByVal IDSecuencia As Long) As String
        ' Find returns an empty structure when nothing matches, and & "" turns its Nothing Clave
        ' into "". For example, with only keys 1 and 2 loaded, sequence 3 gives "".
        ClaveKEKID = lClaves.Find(Function(k) k.IDEmpresa = IDEmpresa And k.IDSecuencia = IDSecuencia).Clave & ""
    End Function

    Private Function NombreArchivo(ByVal IDEmpresa As String, ByVal IDSecuencia As Long) As String
        ' Carpeta is used as a plain prefix, so it needs its trailing separator: "/tmp/k/",
        ' 000001, 2 gives /tmp/k/000001_000002.kek. Sequences above 999999 get more digits.
        NombreArchivo = Carpeta & IDEmpresa & "_" & Format(IDSecuencia, "000000") & ".kek"
    End Function

    Private Sub Registrar(ByVal Mensaje As String)
        ' GuardarLog ignores its own write errors, so logging never changes a method's result.
        If ModoLog = TIPO_MODOLOG.RegistroInicioFin Then GuardarLog(Carpeta, Mensaje)
    End Sub

End Class
