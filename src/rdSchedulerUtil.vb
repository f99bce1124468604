''' <summary>
''' Reads rdSchedulerSettings.xml from the base folder and makes the connection for the database
''' type it names.
''' </summary>
Public Class rdSchedulerUtil

    ''' <summary>
    ''' The folder of the running assembly, without a trailing separator.
    ''' </summary>
    Public Shared Function GetBaseFolder() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function

    ''' <summary>
    ''' Loads the settings file afresh on every call, so a changed setting is read without a restart.
    ''' </summary>
    Public Shared Function GetSettingsXmlDocument() As System.Xml.XmlDocument
        Dim settingsXmlDoc As New System.Xml.XmlDocument
        settingsXmlDoc.Load(GetBaseFolder() & System.IO.Path.DirectorySeparatorChar & "rdSchedulerSettings.xml")
        Return settingsXmlDoc
    End Function

    ''' <summary>
    ''' The ConnectionString attribute of /Setting/Connection.
    ''' </summary>
    Public Shared Function GetDbConnString() As String
        Return GetSettingsXmlDocument().SelectSingleNode("/Setting/Connection/@ConnectionString").Value
    End Function

    ''' <summary>
    ''' Returns /Setting/Connection/@Type and sets oCon to a new, closed connection for it. A missing
    ''' Connection element or an unknown type throws.
    ''' </summary>
    Public Function CheckConnectionElement(ByRef oCon As IDbConnection, ByVal oProvider As rdDataProvider) As String
        Dim eleConnection As System.Xml.XmlElement = GetSettingsXmlDocument().SelectSingleNode("/Setting/Connection")
        If IsNothing(eleConnection) Then
            Throw New Exception("The Connection element is missing from rdSchedulerSettings.xml.")
        End If
        Dim sType As String = eleConnection.GetAttribute("Type")
        oCon = oProvider.GetConnection(sType, eleConnection.GetAttribute("ConnectionString"))
        Return sType
    End Function

End Class
