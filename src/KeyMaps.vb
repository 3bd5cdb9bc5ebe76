' Maps joystick buttons to keyboard keys for each player and each game process, and loads and
' saves these maps as XML. PlayerKeyDictionary holds one key for each JoystickButton for a single
' player, and ProcessKeyMap groups these dictionaries by player number under a game's name,
' process name and path. LoadListFromFile builds a dictionary keyed by process name from Keymap
' elements. SaveListToFile writes the same shape back but leaves out unmapped buttons, and it
' leaves out the player attribute for player 1.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class PlayerKeyDictionary
    Public ID As Integer 'player number
    ''' <summary>
    ''' Initializes all keys to none
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeKeys()
        ' Seeds Keys.None for every enum member, so GetAssociatedKey finds any defined button and
        ' SetKey only ever overwrites an entry.
        For Each button As JoystickButton In System.Enum.GetValues(GetType(NDCProtocol.JoystickButton))
            _keys.Add(button, Keys.None)
        Next
    End Sub
    Public Sub New(ByVal playerID As Integer)
        InitializeKeys()
        ID = playerID
    End Sub
    Public Sub New()
        InitializeKeys()
        ID = 1
    End Sub
    ''' <summary>
    ''' Field initializers run before the constructor bodies, so this dictionary already exists when
    ''' InitializeKeys fills it.
    ''' </summary>
    Private _keys As New Dictionary(Of JoystickButton, Keys)
#Region "Mapping"
    Public Sub SetKey(ByVal jButton As JoystickButton, ByVal key As Keys)
        ' Indexer assignment adds or replaces, so setting an already seeded button does not throw.
        _keys(jButton) = key
    End Sub
    Public Function GetAssociatedKey(ByVal jButton As JoystickButton) As Keys
        ' Throws KeyNotFoundException only for a value outside the enum, because every defined
        ' member is seeded.
        Return _keys(jButton)
    End Function
    Public Function GetAssociatedKey(ByVal jButtonName As String) As Keys
        ' Enum.Parse is case-sensitive here and throws on an unknown name; for example
        ' "StartButton" works but "Start" fails.
        Return Me.GetAssociatedKey( _
            CType(System.Enum.Parse(GetType(NDCProtocol.JoystickButton), jButtonName), JoystickButton))
    End Function
    ''' <summary>
    ''' Returns the live dictionary rather than a copy, so changes made through it alter this
    ''' player's mapping.
    ''' </summary>
    Public ReadOnly Property GetKeys() As Dictionary(Of JoystickButton, Keys)
        Get
            Return _keys
        End Get
    End Property
    ''' <summary>
    ''' Buttons not set here keep Keys.None; A and StartButton both map to Enter.
    ''' </summary>
    Public Shared Function GetDefaults() As PlayerKeyDictionary
        Dim dictionary As New PlayerKeyDictionary
        dictionary.SetKey(JoystickButton.A, Keys.Enter)
        ' B is space
        dictionary.SetKey(JoystickButton.B, Keys.Space)
        dictionary.SetKey(JoystickButton.X, Keys.LControlKey)
        dictionary.SetKey(JoystickButton.Y, Keys.LMenu)
        dictionary.SetKey(JoystickButton.Down, Keys.S)
        dictionary.SetKey(JoystickButton.Up, Keys.W)
        dictionary.SetKey(JoystickButton.Left, Keys.A)
        dictionary.SetKey(JoystickButton.Right, Keys.D)
        ' start is enter
        dictionary.SetKey(JoystickButton.StartButton, Keys.Enter)
        dictionary.SetKey(JoystickButton.SelectButton, Keys.LShiftKey)
        dictionary.ID = 1
        Return dictionary
    End Function

#End Region

End Class

Public Class ProcessKeyMap
    Public Name As String
    Public ProcessName As String
    Public GamePath As String
    Public PlayersKeys As Dictionary(Of Integer, PlayerKeyDictionary)
    Public Sub New(ByVal keymap_name As String, ByVal keymap_pname As String, _
                   ByVal keymap_playerskeys As Dictionary(Of Integer, PlayerKeyDictionary))
        Name = keymap_name
        ProcessName = keymap_pname
        PlayersKeys = keymap_playerskeys
    End Sub
    Public Sub New(ByVal keymap_name As String, ByVal keymap_pname As String)
        Name = keymap_name
        ProcessName = keymap_pname
        PlayersKeys = New Dictionary(Of Integer, PlayerKeyDictionary)
    End Sub
    Public Sub New(ByVal keymap_name As String, ByVal keymap_pname As String, _
                   ByVal keymap_gamepath As String)
        Name = keymap_name
        ProcessName = keymap_pname
        GamePath = keymap_gamepath
        PlayersKeys = New Dictionary(Of Integer, PlayerKeyDictionary)
    End Sub
    ''' <summary>
    ''' Generates a dictionary of Keymaps from a keymaps XML file
    ''' </summary>
    ''' <param name="filePath">the XML file path</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadListFromFile(ByVal filePath As String) As Dictionary(Of String, ProcessKeyMap)
        Dim list As New Dictionary(Of String, ProcessKeyMap)
        Dim doc As New XmlDocument 'new XML document sent
        ' With no resolver, the loader does not fetch external DTDs or entities that the file
        ' references.
        doc.XmlResolver = Nothing
        doc.Load(filePath) 'Load the XML file
        ' GetElementsByTagName searches every descendant, so Keymap elements are found at any
        ' depth.
        For Each xmlKeymap As XmlElement In doc.GetElementsByTagName("Keymap")
            Dim keymap_name As String = xmlKeymap.GetAttribute("name")
            Dim keymap_pname As String = xmlKeymap.GetAttribute("process")
            Dim keymap_path As String = xmlKeymap.GetAttribute("gamepath")
            Dim keymap As New ProcessKeyMap(keymap_name, keymap_pname, keymap_path)
            For Each xmlKeys As XmlElement In xmlKeymap.GetElementsByTagName("Keys")
                Dim playerIndex As Integer = 1
                Dim playerIDstr As String = xmlKeys.GetAttribute("player")
                ' A missing player attribute comes back empty, and VB string comparison treats
                ' that as equal to Nothing, so the keys default to player 1. This matches
                ' SaveListToFile, which writes the attribute only for IDs above 1. A non-numeric
                ' value makes CInt throw.
                If playerIDstr <> Nothing Then 'if recorded map
                    playerIndex = CInt(playerIDstr)
                End If
                Dim playerKeys As New PlayerKeyDictionary(playerIndex)
                ' Each button name is looked up as a tag. A missing tag gives Nothing, which CInt
                ' turns into 0 (Keys.None), so absent buttons stay unmapped.
                For Each joyButtonStr In System.Enum.GetNames(GetType(JoystickButton))
                    playerKeys.SetKey(CByte(System.Enum.Parse(GetType(JoystickButton), joyButtonStr)), _
                                      CInt(GetFirstElementTextByTagName(xmlKeys, joyButtonStr)))
                Next
                ' Two Keys elements with the same player number in one Keymap make Add throw and
                ' abort the load.
                keymap.PlayersKeys.Add(playerIndex, playerKeys)
            Next
            ' Two Keymap elements with the same process attribute also make Add throw.
            list.Add(keymap.ProcessName, keymap)
        Next
        Return list
    End Function
    Private Shared Function GetFirstElementTextByTagName( _
                     ByVal el As XmlElement, ByVal tagName As String) As String
        Dim nodes = el.GetElementsByTagName(tagName)
        ' Only the first match is used, and the search covers all descendants of el.
        If nodes.Count > 0 Then Return nodes(0).InnerText Else Return Nothing
    End Function
    ''' <summary>
    ''' Saves a dictionary of Keymaps to a keymaps XML file
    ''' </summary>
    ''' <param name="filePath">the XML file path</param>
    ''' <param name="KeyMaps">keymaps dictionary</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveListToFile(ByVal filePath As String, _
                                     ByVal KeyMaps As Dictionary(Of String, ProcessKeyMap))
        Dim doc As New XmlDocument ' the XML document
        Dim root As XmlElement = doc.CreateElement("KeyMaps")
        For Each keymap As ProcessKeyMap In KeyMaps.Values
            'add game process information
            Dim xmlKeymap As XmlElement = doc.CreateElement("Keymap")
            ' The <> Nothing test also skips empty strings, so empty values produce no attribute.
            If keymap.Name <> Nothing Then xmlKeymap.SetAttribute("name", keymap.Name)
            If keymap.ProcessName <> Nothing Then xmlKeymap.SetAttribute("process", keymap.ProcessName)
            If keymap.GamePath <> Nothing Then xmlKeymap.SetAttribute("gamepath", keymap.GamePath)

            For Each playerKeys In keymap.PlayersKeys.Values()
                'add player keys names
                Dim xmlKeys As XmlElement = doc.CreateElement("Keys")
                ' An ID of 1 round-trips through the missing attribute, but an ID of 0 or less
                ' would also be written without it and would load back as player 1.
                If playerKeys.ID > 1 Then 'multiple players 
                    xmlKeys.SetAttribute("player", playerKeys.ID)
                End If
                For Each jbKey In playerKeys.GetKeys
                    ' Unmapped buttons are left out of the file and come back as Keys.None on
                    ' load.
                    If jbKey.Value <> Keys.None Then
                        ' The button's enum name becomes the tag name that LoadListFromFile
                        ' matches through Enum.GetNames.
                        Dim xmlKeyName As XmlElement = doc.CreateElement(jbKey.Key.ToString)
                        ' Stores the numeric key code, for example 13 for Keys.Enter, which the
                        ' loader reads back with CInt.
                        xmlKeyName.InnerText = CInt(jbKey.Value)
                        xmlKeys.AppendChild(xmlKeyName)
                    End If
                Next
                xmlKeymap.AppendChild(xmlKeys)
            Next
            root.AppendChild(xmlKeymap)
        Next
        doc.AppendChild(root)
        doc.Save(filePath) 'SAVE IT!
    End Sub
End Class
