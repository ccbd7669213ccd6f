' Keeps a shared cache of formatting themes, keyed by name, filled from the backend over an RFC
' call or from an offline XML file and written back the same two ways. The shared constructor
' subscribes to connection changes and loads at once if a connection exists. A connection change
' empties the cache and flags so the next load fetches again. Loading runs through CreateFromXml,
' which deserializes the THEMES element into the structures at the end and wraps each theme in
' BExTheme. Saving reverses this through Serialize.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC

#Region "Structures"

Public NotInheritable Class BExThemes
    Public Class NotAuthorized : Inherits Exception
        Friend Sub New()
            MyBase.New("Not authorized to change themes")
        End Sub
    End Class
    ' ----------------------------------------------------------------------------------------
    ' Every entity in the backend based on ABAP data-dictionary is represented as a structure.
    ' ----------------------------------------------------------------------------------------
#Region "Serializing definitions"
    Private Shared psAuthorized As Boolean
    Private Shared psDefaultTheme As String
    Private Shared psDic As IDictionary
    ''' <summary>
    ''' Set only after a successful backend or file load, and cleared by ConnectionChanged; while
    ''' True, both load methods skip fetching.
    ''' </summary>
    Private Shared psLoaded As Boolean

    Public Shared ReadOnly Property Authorized() As Boolean
        Get
            Return psAuthorized
        End Get
    End Property

    Public Shared ReadOnly Property DefaultTheme() As String
        Get
            Return psDefaultTheme
        End Get
    End Property
    ''' <summary>
    ''' Removes the theme from the cache only; the backend keeps it until SaveToBackend sends the
    ''' whole set. Clearing a matching default keeps Serialize from writing a default that names no
    ''' theme.
    ''' </summary>
    Public Shared Sub Delete(ByVal iThemeName As String)
        If Not Authorized Then Throw New NotAuthorized()
        If psDic.Contains(iThemeName) Then psDic.Remove(iThemeName)
        If iThemeName = psDefaultTheme Then psDefaultTheme = ""
    End Sub
    ''' <summary>
    ''' Hashtable lookups by an unknown name return Nothing rather than throwing.
    ''' </summary>
    Public Shared ReadOnly Property Theme(ByVal iName As String) As BExTheme
        Get
            Return CType(psDic.Item(iName), BExTheme)
        End Get
    End Property
    Public Shared ReadOnly Property Themes() As IEnumerable
        Get
            Return psDic.Keys
        End Get
    End Property
    ''' <summary>
    ''' The new theme carries only its name, with Styles left Nothing. Hashtable.Add throws
    ''' ArgumentException if the name is already cached. Unlike Delete, this does not check
    ''' Authorized.
    ''' </summary>
    Public Shared Function Add(ByVal iName As String) As BExTheme
        Dim m As BExDeSer_Theme
        m.THEMENM = iName
        Dim result As BExTheme = New BExTheme(m)
        psDic.Add(iName, result)
        Return result
    End Function
    ''' <summary>
    ''' Asks the backend to check the name as a theme object (TLOGO THEM) and returns the reply text
    ''' unchanged; the returned message structure is not inspected.
    ''' </summary>
    Public Shared Function CheckName(ByVal iName As String) As String
        Dim ls As BExParameter = New BExParameter
        ls.Add("APPLICATION", "SERVICES")
        ls.Add("CMD", "NAME_CHECK")
        ls.Add("OBJNM", iName)
        ls.Add("TLOGO", "THEM")
        Dim reply As String
        Dim b2 As Byte()
        Dim Message As BICS_PROV_T_MESSAGE
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE( _
           ls.ToString, reply, _
           b2, _
           Message)
        Return reply

    End Function
    Shared Sub New()
        ' The handler is attached before the first load, so any later connection switch resets
        ' what is loaded here.
        AddHandler CommunicationFactory.MainConnectionChanged, AddressOf ConnectionChanged
        psDic = New Hashtable
        If CommunicationFactory.Connected Then LoadFromBackend()
    End Sub

    ''' <summary>
    ''' Resets every piece of shared state so the next LoadFromBackend or LoadFromFile rebuilds the
    ''' cache for the new connection.
    ''' </summary>
    Private Shared Sub ConnectionChanged(ByVal iArgs As BExCommunicationEventArgs)
        psLoaded = False
        psAuthorized = False
        psDefaultTheme = Nothing
        psDic.Clear()
    End Sub

    Private Sub New()
    End Sub

    Private Shared Sub CreateFromXml(ByVal iString As String)
        Dim m As BExDeSer_Theme
        Dim ThemesCollection As BExDeSer_Themes
        Dim doc As New XmlDocument
        ' With no resolver, the parser fetches no external DTDs or entities named in the reply.
        doc.XmlResolver = Nothing
        doc.LoadXml(iString)
        ' The root THEMES element wraps a child array also named THEMES; matches come in document
        ' order, so item 0 is the outer root that the serializer expects. If there is no match,
        ' nothing changes.
        Dim themesNodes As XmlNodeList = doc.GetElementsByTagName("THEMES")
        If themesNodes.Count > 0 Then
            Dim reader As New StringReader(themesNodes.Item(0).OuterXml)
            Dim serial As XmlSerializer = New XmlSerializer(GetType(BExDeSer_Themes))
            ThemesCollection = CType(serial.Deserialize(reader), BExDeSer_Themes)
            psDefaultTheme = ThemesCollection.DEFAULTTHEME
            psAuthorized = (ThemesCollection.AUTHORIZED = "X")
            If Not ThemesCollection.THEMES Is Nothing Then
                For Each m In ThemesCollection.THEMES
                    Dim theme As BExTheme = New BExTheme(m)
                    ' The cache is not cleared first, so a name already present makes
                    ' Hashtable.Add throw.
                    psDic.Add(theme.Name, theme)
                Next
            End If
        End If
    End Sub

    Public Shared Sub LoadFromBackend()
        Dim ls As BExParameter = New BExParameter
        Dim b2 As Byte()
        Dim reply As String
        Dim t1 As Long = DateTime.Now.Ticks
        ' The version is compared as a string. Older servers return early and leave psLoaded
        ' False.
        If CommunicationFactory.SAPConnection.ServerVersion < "4" Then Return
        Dim Message As BICS_PROV_T_MESSAGE
        If Not psLoaded Then
            ls.Add("APPLICATION", "THEMES")
            ls.Add("CMD", "GET_THEMES")
            CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE( _
               ls.ToString, reply, _
               b2, _
               Message)
            CreateFromXml(reply)
            psLoaded = True
        End If
        ' Ticks are 100 ns, so dividing by 1,000,000 gives tenths of a second; 2.5 s is 25,000,000
        ' ticks and logs 25.
        Trace.WriteLine("BExThemes.LoadFromBackend: " & (DateTime.Now.Ticks - t1) / 1000000)
    End Sub

    Public Shared Sub SaveToBackend()
        Dim ls As BExParameter = New BExParameter
        Dim b2 As Byte()
        Dim r As StringWriter = New StringWriter
        Dim themesXml As String
        Dim ThemesCollection As BExDeSer_Themes
        If Not Authorized Then Throw New NotAuthorized()
        ' The whole cache is sent, not just changes, so deletions and additions reach the backend
        ' together.
        ThemesCollection = Serialize()
        Dim mSerial As XmlSerializer
        mSerial = New XmlSerializer(ThemesCollection.GetType())
        mSerial.Serialize(r, ThemesCollection)
        themesXml = r.GetStringBuilder.ToString
        ls.Add("APPLICATION", "THEMES")
        ls.Add("CMD", "SET_THEMES")
        ls.Add("THEMES", themesXml)
        Dim Message As BICS_PROV_T_MESSAGE
        ' The reply is written into themesXml and is not used afterwards.
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE( _
           ls.ToString, themesXml, _
           b2, _
           Message)
    End Sub
    Public Shared Function SaveToFile(ByVal iPath As String) As Boolean
        Dim ThemesCollection As BExDeSer_Themes
        Try

            ThemesCollection = Serialize()
            Dim mSerial As XmlSerializer
            mSerial = New XmlSerializer(ThemesCollection.GetType())
            ' The file name is appended straight to iPath, so iPath needs a trailing separator;
            ' "C:\data\" gives "C:\data\BExThemesOffline.xml".
            Using sw As StreamWriter = New StreamWriter(iPath & "BExThemesOffline.xml")

                mSerial.Serialize(sw, ThemesCollection)
                sw.Flush()
                sw.Close()
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, whether in serializing or in writing, is reported only as False; the
            ' file is closed either way.
            Return False
        End Try
    End Function
    Public Shared Function LoadFromFile(ByVal iPath As String) As Boolean
        ' Once anything has loaded, this returns True without reading the file. On failure it
        ' returns False and psLoaded stays False, so a later call may retry.
        If Not psLoaded Then
            Try
                Dim sr As StreamReader = New StreamReader(iPath & "BExThemesOffline.xml")

                Dim xmlstring As String = sr.ReadToEnd()
                sr.Close()
                CreateFromXml(xmlstring)
                psLoaded = True
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return psLoaded
        End If
    End Function
    ''' <summary>
    ''' Theme order follows Hashtable enumeration, not insertion order. AUTHORIZED is left Nothing,
    ''' so the serializer writes no such element.
    ''' </summary>
    Private Shared Function Serialize() As BExDeSer_Themes
        Dim m As BExTheme
        Dim l As ArrayList = New ArrayList
        Dim result As BExDeSer_Themes
        result.DEFAULTTHEME = psDefaultTheme
        For Each m In psDic.Values
            l.Add(m.Serialize)
        Next
        result.THEMES = CType(l.ToArray(GetType(BExDeSer_Theme)), BExDeSer_Theme())
        Return result
    End Function
#End Region
End Class
''' <summary>
''' XmlSerializer maps each public field to an element of the same name, so renaming a field changes
''' the XML the backend sees.
''' </summary>
Public Structure BExDeSer_Style
    Public STYLENM As Integer
    Public NAME As String
    Public FONTSIZE As Integer
    Public BOLD, ITALIC As String
    Public UNDERLINE, SUBSCRIPT, SUPERSCRIPT As String
    Public FALPHA As Integer
    Public FRED As Integer
    Public FGREEN As Integer
    Public FBLUE As Integer
    Public HALIGNMENT As Integer
    Public VALIGNMENT As Integer
    Public ALPHA As Integer
    Public RED As Integer
    Public GREEN As Integer
    Public BLUE As Integer
    Public INDENT, FCINDEX, CINDEX As Integer
    Public WRAPTEXT, FLTYPE As String
    Public FLRED, FLGREEN, FLBLUE, FLCINDEX As Integer
    Public FLWEIGHT, FRTYPE As String
    Public FRRED, FRGREEN, FRBLUE, FRCINDEX As Integer
    Public FRWEIGHT, FTTYPE As String
    Public FTRED, FTGREEN, FTBLUE, FTCINDEX As Integer
    Public FTWEIGHT, FBTYPE As String
    Public FBRED, FBGREEN, FBBLUE, FBCINDEX As Integer
    Public FBWEIGHT As String
End Structure

Public Structure BExDeSer_Theme
    Public THEMENM As String
    Public [Readonly] As String
    ''' <summary>
    ''' Styles travel as a STYLES element holding one RSR_S_STYLE element per style.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItem("RSR_S_STYLE"), _
   System.Xml.Serialization.XmlArray("STYLES")> _
     Public Styles() As BExDeSer_Style
End Structure

''' <summary>
''' Root of both the backend reply and the offline file. AUTHORIZED equal to "X" is the only value
''' that grants change rights.
''' </summary>
<XmlRoot("THEMES")> Public Structure BExDeSer_Themes
    Public DEFAULTTHEME As String
    <System.Xml.Serialization.XmlArray("THEMES"), System.Xml.Serialization.XmlArrayItem("RSR_SX_THEME")> Public THEMES() As BExDeSer_Theme
    Public AUTHORIZED As String
End Structure
#End Region
