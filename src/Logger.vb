''' <summary>
''' This class interacts with an external text file to log information in any part of the application. Example use: for runtime debugging
''' </summary>
''' <remarks></remarks>
Public Class Logger

    Private filePath As String = ""

    ''' <summary>
    ''' Initializes the log file, creating and deleting old logs if applicable
    ''' </summary>
    ''' <param name="path">The path to the log file</param>
    Public Sub New(ByVal path As String)
        ' The path is concatenated as is, so it must end with a separator. Example: "C:\x\" gives
        ' "C:\x\logs.txt".
        Me.filePath = path + "logs.txt"
        ' The directory must exist before the file is created. A failure only shows a message, and
        ' the constructor carries on.
        Me.createDirectory(path)
        ' on purge le fichier de logs au démarrage
        System.IO.File.Create(filePath).Dispose()
    End Sub

    ''' <summary>
    ''' Outputs the formatted text to the file as an additive
    ''' </summary>
    ''' <param name="logMessage">A string for the logged message</param>
    Public Sub AppendLog(logMessage)
        ' The file is opened and closed for each entry, so every entry is on disk once the call
        ' returns.
        Using w As IO.StreamWriter = IO.File.AppendText(filePath)
            ' Write to the file
            Me.Log(logMessage, w)
        End Using
    End Sub

    ''' <summary>
    ''' Formats the logMessage and sends it to the designated file
    ''' </summary>
    ''' <param name="logMessage">The message to be logged</param>
    ''' <param name="w">A TextWriter object to access the file</param>
    Public Sub Log(ByVal logMessage As String, ByVal w As IO.TextWriter)
        ' Write a string to the text file
        w.Write(vbCrLf + "Prisalia : ")
        ' Write the log message
        w.WriteLine(String.Format("{0} {1}", DateTime.Now.ToLongTimeString, DateTime.Now.ToLongDateString))
        ' An entry reads "Prisalia : <time> <date>", then "  :<message>", then a dash line.
        w.WriteLine(String.Format("  :{0}", logMessage))
        ' Write a line of text to the file
        w.WriteLine("-------------------------------")
    End Sub

    ''' <summary>
    ''' Dumps the entire log file to the user. This is a utility feature
    ''' </summary>
    ''' <param name="r">A StreamReader object to access to the data</param>
    Public Sub DumpLog(ByVal r As IO.StreamReader)
        Dim line As String = r.ReadLine()
        ' Read the file line by line
        Do Until line Is Nothing
            Console.WriteLine(line)
            ' Read one line from file
            line = r.ReadLine()
        Loop
    End Sub

    Public Sub createDirectory(ByVal path As String)
        Try
            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If
        Catch exc As Exception
            MessageBox.Show("Erreur lors de la création du répertoire d'installation: " & exc.Message)
        End Try
    End Sub

End Class
