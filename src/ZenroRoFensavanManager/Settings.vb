Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Linq
Imports ZenroRo.Fensavan.Manager.Model

''' <summary>
''' The user's settings, kept between runs in an XML file under the application data folder.
''' </summary>
Friend NotInheritable Class Settings

    Private Shared ReadOnly FilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenroRo", "Fensavan Manager", "Settings.xml")

    Private ReadOnly _recentDevices As New ObservableCollection(Of RecentDevice)()
    Private ReadOnly _resultColumns As New List(Of String)()

    Public ReadOnly Property RecentDevices As ObservableCollection(Of RecentDevice)
        Get
            Return _recentDevices
        End Get
    End Property

    ''' <summary>
    ''' Names of TighteningResult properties shown as columns on the results page.
    ''' </summary>
    Public ReadOnly Property ResultColumns As IList(Of String)
        Get
            Return _resultColumns
        End Get
    End Property

    ''' <summary>
    ''' Where the find request is sent; the broadcast address by default.
    ''' </summary>
    Public Property FindAddress As Net.IPAddress = Net.IPAddress.Broadcast

    ''' <summary>
    ''' Puts the file at the top of the recent list, dropping an older entry for the same file.
    ''' </summary>
    Public Sub AddRecentDevice(fileName As String, address As DeviceAddress)
        For Each old In _recentDevices.Where(Function(r) String.Equals(r.FileName, fileName, StringComparison.OrdinalIgnoreCase)).ToList()
            _recentDevices.Remove(old)
        Next
        _recentDevices.Insert(0, New RecentDevice(fileName, If(address Is Nothing, Nothing, address.ToString())))
    End Sub

    Public Shared Function Load() As Settings
        Dim settings As New Settings()
        If Not File.Exists(FilePath) Then
            settings._resultColumns.AddRange({"JobId", "ParameterId", "Ok", "Torque", "Angle", "TorqueStatus", "AngleStatus", "Timestamp"})
            Return settings
        End If
        Dim root = XElement.Load(FilePath)
        For Each elm In root.Elements("RecentDevice")
            settings._recentDevices.Add(New RecentDevice(CStr(elm.Attribute("FileName")), CStr(elm.Attribute("Address"))))
        Next
        For Each elm In root.Elements("ResultColumn")
            settings._resultColumns.Add(elm.Value)
        Next
        If root.Element("FindAddress") IsNot Nothing Then settings.FindAddress = Net.IPAddress.Parse(root.Element("FindAddress").Value)
        Return settings
    End Function

    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Dim root As New XElement("Settings",
            _recentDevices.Select(Function(r) New XElement("RecentDevice", New XAttribute("FileName", r.FileName), If(r.Address Is Nothing, Nothing, New XAttribute("Address", r.Address)))),
            _resultColumns.Select(Function(c) New XElement("ResultColumn", c)),
            New XElement("FindAddress", FindAddress.ToString()))
        root.Save(FilePath)
    End Sub
End Class
