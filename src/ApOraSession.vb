''' <summary>
''' Holds a session object, a database object, connection fields, and arrays of parameter, CLOB and
''' BLOB entries. The constructor sizes the three arrays and sets GConnected to False.
''' Class_Terminate_Renamed resets parameters through bInitParameters before dropping the session
''' and database references. As written, the execute, connect and init methods return False and the
''' parameter lookups return Nothing, so callers see every operation as failed or empty.
''' </summary>
Friend Class ApOraSession

    Private GOraSession As Object
    Private GOraDatabase As Object
    Private GOraParameters As String
    Public GConnected As Boolean
    Private utilConnect As String
    Private mdpConnect As String
    Private strBase As String
    Private curProcMsg As String
    ''' <summary>
    ''' Each parameter entry pairs a name with a direction, a server type and a value, all held as
    ''' untyped objects.
    ''' </summary>
    Private GTabParameters() As TParameter
    Private GTClob() As TClob
    Private GTBlob() As TBlob

    Private Structure TBlob
        Dim sId As String
        Dim vOraBlob As Object
    End Structure

    Private Structure TClob
        Dim sId As String
        Dim vOraClob As Object
    End Structure

    Private Structure TParameter
        Dim sName As String
        Dim vInOut As Object
        Dim vServerType As Object
        Dim vValue As Object
    End Structure

    Public Property ApOraDatabase() As Object
        Get
            ApOraDatabase = GOraDatabase
        End Get
        Set(ByVal value As Object)
            GOraDatabase = value
        End Set
    End Property

    Public ReadOnly Property ApOraSession_Renamed() As Object
        Get
            ApOraSession_Renamed = GOraSession
        End Get
    End Property

    Public Function bExecuteSQL(ByRef sProc As String) As Boolean
        Return False
    End Function


    Public Function bExecuteSQLNoTransaction(ByRef sProc As String) As Boolean
        Return False
    End Function

    Public Function bConnexion(ByRef sUserName As String, ByRef sPassword As String, ByRef sDatabase As String, ByRef errNum As Integer, ByRef errString As String) As Boolean
        Return False
    End Function

    Public Function bInitParameters(Optional ByRef sProc As String = "") As Boolean
        Return False
    End Function

    Private Sub Class_Initialize_Renamed()

        On Error GoTo Class_Initialize_Err

        ' ReDim (0) leaves one element at index 0, so UBound works on each array before anything
        ' is added.
        ReDim GTabParameters(0)

        ReDim GTClob(0)

        ReDim GTBlob(0)

        GConnected = False

        Exit Sub

Class_Initialize_Err:

        ' Resume Next keeps a failure inside Erreur from escaping the constructor.
        On Error Resume Next
        Erreur("Class_Initialize", Err.Number, Err.Description)

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Function sConstituteParametersString() As String

        sConstituteParametersString = ""

    End Function

    Public Function vParameterCLOB(ByRef sName As String) As Object
        Return Nothing
    End Function

    Public Function vParameterBLOB(ByRef sName As String) As Object
        Return Nothing
    End Function


    Public Function vParameterValue(ByRef sName As String) As Object
        Return Nothing
    End Function

    Private Sub Class_Terminate_Renamed()

        On Error GoTo Class_Terminate_Err

        ' Parameters are reset first, while the database and session references are still set.
        bInitParameters()

        GOraSession = Nothing

        GOraDatabase = Nothing

        Exit Sub

Class_Terminate_Err:
        On Error Resume Next
        Erreur("Class_Terminate", Err.Number, Err.Description)

    End Sub

    Private Function bDropTempsCLOBS() As Boolean
        Return False
    End Function

    Private Function bDropTempsBLOBS() As Boolean
        Return False
    End Function

End Class
