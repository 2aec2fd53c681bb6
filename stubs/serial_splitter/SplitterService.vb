''' <summary>
''' STAND-IN for the splitter vendor's serial_splitter.dll (a Windows DLL that can't be had here).
''' It holds only the functions the suite calls, with the parameter forms of the old declarations,
''' and keeps the splitter's bundles and the machine's real-port list in one plain text file, so
''' that every program of the suite sees the same bundles. The file is named by the environment
''' variable SERIAL_SPLITTER_STATE, else serial_splitter/state.txt in the user's local application
''' data. Its lines:
'''   real COM1                  a real port of this machine (seeded by the user)
'''   bundle NAME                starts a bundle
'''   port SIDE TYPE NAME        a port of the bundle above: side 0 input, 1 output; type 1 real,
'''                              2 virtual, 4 shared
'''   main SIDE NAME             the main port of that side, when one was set
''' </summary>
Public Module SplitterService

    Private Class PortEntry
        Public Name As String
        Public Side As Integer
        Public Type As Integer
    End Class

    Private Class Bundle
        Public Name As String
        Public Ports As New List(Of PortEntry)
        Public Main As String() = {Nothing, Nothing}

        Public Function Names(side As Integer) As IEnumerable(Of String)
            Return Ports.Where(Function(p) p.Side = side).Select(Function(p) p.Name)
        End Function

        Public Function Find(side As Integer, name As Object) As PortEntry
            Return Ports.FirstOrDefault(Function(p) p.Side = side AndAlso p.Name = CStr(name))
        End Function
    End Class

    Private Class State
        Public RealPorts As New List(Of String)
        Public Bundles As New List(Of Bundle)

        Public Function Find(name As Object) As Bundle
            Return Bundles.FirstOrDefault(Function(b) b.Name = CStr(name))
        End Function
    End Class

    Public ReadOnly Property StatePath As String
        Get
            Dim p As String = Environment.GetEnvironmentVariable("SERIAL_SPLITTER_STATE")
            If String.IsNullOrEmpty(p) Then
                p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "serial_splitter", "state.txt")
            End If
            Return p
        End Get
    End Property

    Private Function Load() As State
        Dim st As New State
        If Not File.Exists(StatePath) Then Return st
        Dim current As Bundle = Nothing
        For Each line As String In File.ReadAllLines(StatePath)
            Dim parts As String() = line.Split(New Char() {" "c}, 2)
            If parts.Length < 2 Then Continue For
            Select Case parts(0)
                Case "real"
                    st.RealPorts.Add(parts(1).Trim())
                Case "bundle"
                    current = New Bundle With {.Name = parts(1)}
                    st.Bundles.Add(current)
                Case "port"
                    Dim f As String() = parts(1).Split(New Char() {" "c}, 3)
                    current.Ports.Add(New PortEntry With {.Side = CInt(f(0)), .Type = CInt(f(1)), .Name = f(2)})
                Case "main"
                    Dim f As String() = parts(1).Split(New Char() {" "c}, 2)
                    current.Main(CInt(f(0))) = f(1)
            End Select
        Next
        Return st
    End Function

    Private Sub Save(st As State)
        Dim lines As New List(Of String)
        lines.AddRange(st.RealPorts.Select(Function(r) "real " & r))
        For Each b As Bundle In st.Bundles
            lines.Add("bundle " & b.Name)
            lines.AddRange(b.Ports.Select(Function(p) "port " & p.Side & " " & p.Type & " " & p.Name))
            For side As Integer = 0 To 1
                If b.Main(side) IsNot Nothing Then lines.Add("main " & side & " " & b.Main(side))
            Next
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(StatePath)))
        File.WriteAllLines(StatePath, lines)
    End Sub

    Public Function ConnectToLocalService() As Boolean
        Return True
    End Function

    Public Function DisconnectFromService() As Boolean
        Return True
    End Function

    Public Function GetRealPortsList(ByRef PortNames As Object) As Boolean
        PortNames = Load().RealPorts.ToArray()
        Return True
    End Function

    Public Function GetBundlesNames(ByRef BundleNames As Object) As Boolean
        BundleNames = Load().Bundles.Select(Function(b) b.Name).ToArray()
        Return True
    End Function

    Public Function GetPortsNamesByBundleAndSide(ByRef BundleName As Object, ByVal side As Integer, ByRef PortNames As Object) As Boolean
        Dim b As Bundle = Load().Find(BundleName)
        If b Is Nothing Then Return False
        PortNames = b.Names(side).ToArray()
        Return True
    End Function

    Public Function AddBundle(ByRef BundleName As Object) As Boolean
        Dim st As State = Load()
        If st.Find(BundleName) IsNot Nothing Then Return False
        st.Bundles.Add(New Bundle With {.Name = CStr(BundleName)})
        Save(st)
        Return True
    End Function

    Public Function DeleteBundle(ByRef BundleName As Object) As Boolean
        Dim st As State = Load()
        Dim b As Bundle = st.Find(BundleName)
        If b Is Nothing Then Return False
        st.Bundles.Remove(b)
        Save(st)
        Return True
    End Function

    Public Function BundleAddPort(ByRef BundleName As Object, ByVal side As Integer, ByRef PortName As Object, ByVal portType As Object) As Boolean
        Dim st As State = Load()
        Dim b As Bundle = st.Find(BundleName)
        If b Is Nothing Then Return False
        b.Ports.Add(New PortEntry With {.Name = CStr(PortName), .Side = side, .Type = CInt(portType)})
        Save(st)
        Return True
    End Function

    Public Function BundleSetMainPortForSide(ByRef BundleName As Object, ByVal side As Integer, ByRef PortName As Object) As Boolean
        Dim st As State = Load()
        Dim b As Bundle = st.Find(BundleName)
        If b Is Nothing OrElse b.Find(side, PortName) Is Nothing Then Return False
        b.Main(side) = CStr(PortName)
        Save(st)
        Return True
    End Function

    ''' <summary>The port set with BundleSetMainPortForSide, else the side's first port.</summary>
    Public Function BundleGetMainPortForSide(ByRef BundleName As Object, ByVal side As Integer, ByRef PortName As Object) As Boolean
        Dim b As Bundle = Load().Find(BundleName)
        If b Is Nothing Then Return False
        Dim main As String = If(b.Main(side), b.Names(side).FirstOrDefault())
        If main Is Nothing Then Return False
        PortName = main
        Return True
    End Function

    Public Function BundleGetPortType(ByRef BundleName As Object, ByVal side As Integer, ByRef PortName As Object, ByRef typeOfPort As Object) As Boolean
        Dim b As Bundle = Load().Find(BundleName)
        Dim p As PortEntry = If(b Is Nothing, Nothing, b.Find(side, PortName))
        If p Is Nothing Then Return False
        typeOfPort = p.Type
        Return True
    End Function

    ''' <summary>A real port works only while it is in the real-port list; other ports always work.</summary>
    Public Function BundleGetPortState(ByRef BundleName As Object, ByVal side As Integer, ByRef PortName As Object) As Boolean
        Dim st As State = Load()
        Dim b As Bundle = st.Find(BundleName)
        Dim p As PortEntry = If(b Is Nothing, Nothing, b.Find(side, PortName))
        If p Is Nothing Then Return False
        Return p.Type <> 1 OrElse st.RealPorts.Contains(p.Name)
    End Function

End Module
