' Models one device. It holds exactly 63 parameters (tasks), 99 jobs, a status, and a table of
' known tools keyed by Xbee address and channel. While the table is locked, any change to a
' parameter's Tool makes ParameterPropertyChanged reshape that parameter's Data to match the
' tool's kind. UnlockTools suspends this reaction. Disposing its result rebuilds or extends the
' table from the parameters' current data and then locks it again. The table raises
' collection-change events, so anything bound to Tools sees additions and resets.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reactive.Disposables
Imports ZenroRo.Collections

Namespace Model
Partial Public NotInheritable Class Device
    Implements INotifyPropertyChanged

    Public Const NumberOfTasks As Integer = 63
    Public Const NumberOfJobs As Integer = 99

    Public Sub New(address As DeviceAddress)
      If address Is Nothing Then Throw New ArgumentNullException("address")

      _address = address

      ' Names are built from a 1-based count: index 0 becomes "TASK 1" and index 62 becomes "TASK
      ' 63".
      _parameters = FixedNotifyReadOnlyCollection.Create(NumberOfTasks, Function(i) New Parameter() With {.Name = "TASK " & (i + 1).ToString(CultureInfo.InvariantCulture)})
      _jobs = FixedNotifyReadOnlyCollection.Create(NumberOfJobs, Function(i) New Job() With {.Name = "JOB " & (i + 1).ToString(CultureInfo.InvariantCulture)})

      ' Only parameter changes are watched. Changes to jobs never touch the tool table.
      AddHandler _parameters.ItemPropertyChanged, AddressOf ParameterPropertyChanged

      ' Every new table starts with a NO TOOL entry of kind None.
      AddNoTool()
    End Sub

    Public ReadOnly Property Address() As DeviceAddress
      Get
        Return _address
      End Get
    End Property

    Public ReadOnly Property Tools() As IEnumerable(Of ToolInfo)
      Get
        Return _tools
      End Get
    End Property

    Public ReadOnly Property Parameters() As FixedNotifyReadOnlyCollection(Of Parameter)
      Get
        Return _parameters
      End Get
    End Property

    Public ReadOnly Property Jobs() As FixedNotifyReadOnlyCollection(Of Job)
      Get
        Return _jobs
      End Get
    End Property

    Public Property Status() As QualifierStatus
      Get
        Return _status
      End Get
      Set(value As QualifierStatus)
        ' QualifierStatus is compared by reference. PropertyChanged is raised only when a
        ' different instance is assigned.
        If value IsNot _status Then
          _status = value
          OnPropertyChanged("Status")
        End If
      End Set
    End Property

    Public Function GetToolKind(tool As ToolInfo) As String
      Dim info As ToolSelectionInfo = Nothing
      ' The lookup uses the address and channel comparer. Any ToolInfo with the same address and
      ' channel finds the entry, even if its name differs.
      If Not _tools.TryGetValue(tool, info) Then Throw New ArgumentException("Unknown tool", "tool")
      If info.Kind = ToolKind.Digital Then
        ' The label drops the first four characters of the range member's name. For example, a
        ' name "Xxxx150" gives "Digital 150 FtLb".
        Return String.Format(CultureInfo.InvariantCulture, "Digital {0} FtLb", info.Range.ToString().Substring(4))
      Else
        Return info.Kind.ToString()
      End If
    End Function

    ''' <summary>
    ''' Turns the tool-change reaction off immediately. Any Tool change made before the returned
    ''' object is disposed leaves that parameter's Data untouched.
    ''' </summary>
    Friend Function UnlockTools(options As ToolListOptions) As IDisposable
      _toolsLocked = False
      Return Disposable.Create(Sub()
                                 ' Without KeepOld, the table is emptied and reseeded with NO TOOL
                                 ' before the scan. With KeepOld, earlier entries stay and only
                                 ' unseen tools are added.
                                 If (options And ToolListOptions.KeepOld) = 0 Then
                                   _tools.Clear()
                                   AddNoTool()
                                 End If

                                 For Each parameter In _parameters
                                   Dim tool = parameter.Tool
                                   Dim existing As ToolSelectionInfo = Nothing
                                   If _tools.TryGetValue(tool, existing) Then
                                     ' With Normalize, a parameter whose tool matches an entry is
                                     ' repointed to that entry's ToolInfo instance. The lock is
                                     ' still off at this point, so this assignment does not
                                     ' reshape Data.
                                     If (options And ToolListOptions.Normalize) <> 0 Then parameter.Tool = existing.Tool
                                     Continue For
                                   End If
                                   ' An unseen tool's kind comes from the shape of this
                                   ' parameter's data. Air data gives Air, Click data gives its
                                   ' own kind, and Digital data gives Digital with its range. The
                                   ' first parameter that uses a tool decides that tool's entry.
                                   _tools.Add(tool, parameter.Data.Match(Function(a) New ToolSelectionInfo(tool, ToolKind.Air), _
                                                                         Function(c) New ToolSelectionInfo(tool, c.Kind), _
                                                                         Function(d) New ToolSelectionInfo(tool, ToolKind.Digital, d.Range)))
                                 Next
                                 ' The lock is restored only at the end, so the handler ignores
                                 ' every change made during the rebuild.
                                 _toolsLocked = True
                               End Sub)
    End Function

    ''' <summary>
    ''' Existing entries are never replaced. A tool whose address and channel are already present is
    ''' skipped, so its first registration keeps its kind and range.
    ''' </summary>
    Friend Sub AddTools(tools As IEnumerable(Of ToolSelectionInfo))
      If tools Is Nothing Then Throw New ArgumentNullException("tools")

      For Each tool In tools
        If Not _tools.TryGetValue(tool.Tool, Nothing) Then _tools.Add(tool.Tool, tool)
      Next
    End Sub

    Private Sub AddNoTool()
      Dim noTool = New ToolInfo() With { _
        .Name = "NO TOOL"
      }
      _tools.Add(noTool, New ToolSelectionInfo(noTool, ToolKind.None))
    End Sub

    Private Sub OnPropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
      Implements INotifyPropertyChanged.PropertyChanged

    Private Sub ParameterPropertyChanged(sender As Object, e As Collections.ItemPropertyChangedEventArgs)
      ' Reacts only to changes of Tool, and only while the table is locked.
      If Not String.Equals(e.PropertyName, "Tool") OrElse Not _toolsLocked Then Return

      Dim parameter = _parameters(e.Index)

      Dim toolProperties As ToolSelectionInfo = Nothing
      ' A tool missing from the table throws rather than being guessed. A tool must be in the
      ' table, through AddTools or an unlock cycle, before a parameter can use it.
      If Not _tools.TryGetValue(parameter.Tool, toolProperties) Then Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, "New tool for parameter {0} is unknown.", e.Index))

      Select Case toolProperties.Kind
        Case ToolKind.Air
          Call ReplaceToolIfDifferent(Of ParameterInfo.Air)(parameter)
        ' None, Battery and Click all use Click data tagged with the kind. Existing Click data
        ' with the same kind is kept as it is.
        Case ToolKind.None, ToolKind.Battery, ToolKind.Click
          Dim click = TryCast(parameter.Data, ParameterInfo.Click)
          If click IsNot Nothing Then
            If click.Kind = toolProperties.Kind Then Return
          End If
          parameter.Data = New ParameterInfo.Click() With {.Kind = toolProperties.Kind}
        Case ToolKind.Digital
          ReplaceToolIfDifferent(Of ParameterInfo.Digital)(parameter)
          ' The range is always copied from the tool entry, even when the existing Digital data
          ' was kept.
          CType(parameter.Data, ParameterInfo.Digital).Range = toolProperties.Range
      End Select
    End Sub

    ''' <summary>
    ''' Two tools are equal when their Xbee addresses match ordinally and their channels match.
    ''' Names and other fields are ignored.
    ''' </summary>
    Private NotInheritable Class ToolAddressEqualityComparer
      Implements IEqualityComparer(Of ToolInfo)

      Public Overloads Function Equals(x As ToolInfo, y As ToolInfo) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of ToolInfo).Equals
        If x Is Nothing Then
          Return y Is Nothing
        ElseIf y Is Nothing Then
          Return False
        Else
          Return (String.Equals(x.XbeeAddress, y.XbeeAddress, StringComparison.Ordinal)) AndAlso (x.XbeeChannel = y.XbeeChannel)
        End If
      End Function

      Public Overloads Function GetHashCode(obj As ToolInfo) As Integer Implements System.Collections.Generic.IEqualityComparer(Of ToolInfo).GetHashCode
        If obj Is Nothing Then
          Return 0
        Else
          ' The hash uses only the address and the channel, so any two tools that Equals accepts
          ' get the same hash.
          Return (obj.XbeeAddress.GetHashCode()) Xor (obj.XbeeChannel Or (Not (obj.XbeeChannel << &H10)))
        End If
      End Function
    End Class

    ''' <summary>
    ''' Dictionary that exposes only its keys for enumeration. Add raises an Add notification
    ''' carrying the key, and Clear raises Reset.
    ''' </summary>
    Private NotInheritable Class ObservableKeys(Of TKey, TValue)
      Implements IEnumerable(Of TKey)
      Implements Specialized.INotifyCollectionChanged
      Public Sub New(comparer As IEqualityComparer(Of TKey))
        _wrapped = New Dictionary(Of TKey, TValue)(comparer)
      End Sub

      Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean
        Return _wrapped.TryGetValue(key, value)
      End Function

      Public Sub Add(key As TKey, value As TValue)
        _wrapped.Add(key, value)
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, key))
      End Sub

      Public Sub Clear()
        _wrapped.Clear()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
      End Sub

      Public Function GetEnumerator() As IEnumerator(Of TKey) Implements System.Collections.Generic.IEnumerable(Of TKey).GetEnumerator
        ' Keys come out in the dictionary's enumeration order, which is not guaranteed to be the
        ' order they were added.
        Return _wrapped.Keys.GetEnumerator()
      End Function

      Private Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
      End Function

      Private Sub OnCollectionChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent CollectionChanged(Me, e)
      End Sub

      Public Event CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged
      Private ReadOnly _wrapped As IDictionary(Of TKey, TValue)
    End Class
    Private _address As DeviceAddress
    ''' <summary>
    ''' Two ToolInfo objects with the same address and channel share one entry in this table.
    ''' </summary>
    Private _tools As New ObservableKeys(Of ToolInfo, ToolSelectionInfo)(New ToolAddressEqualityComparer)
    Private ReadOnly _parameters As FixedNotifyReadOnlyCollection(Of Parameter)
    Private _jobs As FixedNotifyReadOnlyCollection(Of Job)
    Private _status As New QualifierStatus
    ''' <summary>
    ''' The table starts locked, so tool changes reshape parameter data from construction on.
    ''' </summary>
    Private _toolsLocked As Boolean = True
  End Class
End Namespace
