' Keeps four boolean options in one shared instance, mySettings, persisted as Settings.xml in
' AppPath through one XmlSerializer. mySettings is Nothing until LoadXML runs, so LoadXML must
' come before any field read or SaveXML. A missing or unreadable file gives a fresh instance with
' every option False.
Imports System.Xml.Serialization
Imports System.IO

Public Class clsSettings
    Private Shared serialize As XmlSerializer = New XmlSerializer(GetType(clsSettings))
    Public Shared mySettings As clsSettings

#Region "Variables"
    Public IsAdvanceMarker As Boolean
    Public IsShowMarkers As Boolean
    Public IsIncludeUVdata As Boolean
    Public IsUseMultiThreading As Boolean
#End Region


    Private Shared ReadOnly Property Filename() As String
        Get
            Return IO.Path.Combine(AppPath, "Settings.xml")
        End Get
    End Property

    ''' <summary>
    ''' With no As clause the function returns Object, boxing True or False; FileMode.Create
    ''' overwrites any earlier file.
    ''' </summary>
    Public Shared Function SaveXML()
        Try
            Using fs As System.IO.FileStream = New System.IO.FileStream(Filename, System.IO.FileMode.Create)
                serialize.Serialize(fs, mySettings)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    Public Shared Sub LoadXML()
        Try
            Using fs As System.IO.FileStream = New System.IO.FileStream(Filename, System.IO.FileMode.Open)
                mySettings = CType(serialize.Deserialize(fs), clsSettings)
            End Using
        Catch ex As Exception
            mySettings = New clsSettings '  defaults
        End Try
    End Sub

End Class
