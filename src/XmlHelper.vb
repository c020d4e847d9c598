Imports System.IO
Imports System.Xml.Serialization
Imports Protection

''' <summary>
''' Reads and writes the settings classes as XML text, encrypted with the key given to New.
''' </summary>
Public Class XmlHelper
    Private _key As String

    Public Sub New(ByVal key As String)
        _key = key
    End Sub

    ''' <summary>
    ''' A missing file, or one that does not read with this key, gives a new BackupConfig.
    ''' </summary>
    Public Function Load(ByVal file As String) As BackupConfig
        Try
            Return CType(Deserialize(GetType(BackupConfig), file), BackupConfig)
        Catch ex As Exception
            Return New BackupConfig
        End Try
    End Function

    Public Sub Save(ByVal config As BackupConfig, ByVal file As String)
        Serialize(config, file)
    End Sub

    ''' <summary>
    ''' A read failure is shown only when showError is True; either way a new Configuration is
    ''' returned.
    ''' </summary>
    Public Function LoadEncrypted(ByVal file As String, ByVal showError As Boolean) As Configuration
        Try
            Return CType(Deserialize(GetType(Configuration), file), Configuration)
        Catch ex As Exception
            If showError Then
                MessageBox.Show(ex.Message, "Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return New Configuration
        End Try
    End Function

    Public Sub SaveEncrypted(ByVal config As Configuration, ByVal file As String)
        Serialize(config, file)
    End Sub

    Private Sub Serialize(ByVal config As Object, ByVal file As String)
        Using writer As New StringWriter
            Dim serializer As New XmlSerializer(config.GetType)
            serializer.Serialize(writer, config)
            DataTransfer.EncryptStringToFile(file, writer.ToString, _key)
        End Using
    End Sub

    Private Function Deserialize(ByVal type As Type, ByVal file As String) As Object
        If Not IO.File.Exists(file) Then
            Return Activator.CreateInstance(type)
        End If
        Using reader As New StringReader(DataTransfer.DecryptFileReturnString(file, _key))
            Dim serializer As New XmlSerializer(type)
            Return serializer.Deserialize(reader)
        End Using
    End Function
End Class
