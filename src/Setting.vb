Namespace Internal

    'Settings store of the library: an XML file in the user's application data folder, folder SellaVia.
    'SoftReg.xml is shared by the programs that use the library, a 3rd-party program has <name>.xml.
    Friend Module Setting

        ''' <summary>
        ''' Path set by Load. Save falls back to it when given no file name, so Load has to run
        ''' before such a Save.
        ''' </summary>
        Public m_FileName As String = String.Empty
        ''' <summary>
        ''' In-memory tree shared by every getter and setter; changes reach disk only through Save.
        ''' It starts empty, so reads before Load return their defaults.
        ''' </summary>
        Private m_Settings As New XElement("Settings")

        Public Sub Load(ByVal programName As String)
            ' An empty name selects the shared file: Load("") reads SellaVia/SoftReg.xml, while
            ' Load("Other") reads SellaVia/Other.xml.
            If String.IsNullOrEmpty(programName) Then programName = "SoftReg"
            m_FileName = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SellaVia", programName & ".xml")
            ' A missing file gives an empty tree instead of an error, but a malformed file makes
            ' XElement.Load throw.
            m_Settings = If(IO.File.Exists(m_FileName), XElement.Load(m_FileName), New XElement("Settings"))
        End Sub

        Public Sub Save(ByVal fileName As String)
            If String.IsNullOrEmpty(fileName) Then fileName = m_FileName
            ' CreateDirectory does nothing when the folder already exists, and it creates the
            ' SellaVia folder on the first save.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
            m_Settings.Save(fileName)
        End Sub

        'Value under a subkey (a request key)
        Public Function GetValue(ByVal section As String, ByVal key As String, ByVal subKey As String, ByVal defaultValue As String) As String
            Dim mstr_Value As String = Nothing
            ' Builds the whole subkey dictionary for one lookup. A missing section, key or subkey
            ' each ends in defaultValue.
            If GetValues(section, key).TryGetValue(subKey, mstr_Value) Then Return mstr_Value
            Return defaultValue
        End Function

        'Value of the key itself (an older file's single answer key)
        Public Function GetValue(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
            ' The null-conditional chain turns a missing section, key or attribute into Nothing,
            ' which If then replaces by defaultValue.
            Return If(m_Settings.Element(section)?.Element(key)?.Attribute("Value")?.Value, defaultValue)
        End Function

        Public Function GetValues(ByVal section As String, ByVal key As String) As Dictionary(Of String, String)
            Dim mdic_Values As New Dictionary(Of String, String)
            Dim mx_Key As XElement = m_Settings.Element(section)?.Element(key)

            If mx_Key IsNot Nothing Then
                For Each mx_SubKey As XElement In mx_Key.Elements("SubKey")
                    ' Indexer assignment rather than Add, so a duplicated Name keeps the last
                    ' subkey's value instead of throwing.
                    mdic_Values(mx_SubKey.@Name) = mx_SubKey.@Value
                Next
            End If
            Return mdic_Values
        End Function

        Public Sub SetValue(ByVal section As String, ByVal key As String, ByVal subKey As String, ByVal value As String)
            ' ChildElement creates a missing section and key, so SetValue also works on an empty
            ' tree.
            Dim mx_Key As XElement = ChildElement(ChildElement(m_Settings, section), key)
            ' Finds the subkey by its Name attribute; when names repeat, the first one wins.
            Dim mx_SubKey As XElement = mx_Key.Elements("SubKey").FirstOrDefault(Function(x) x.@Name = subKey)

            If mx_SubKey Is Nothing Then
                mx_SubKey = New XElement("SubKey", New XAttribute("Name", subKey))
                mx_Key.Add(mx_SubKey)
            End If
            ' Adds or replaces the Value attribute. Nothing is written to disk until Save.
            mx_SubKey.@Value = value
        End Sub

        'Removes the key's own value, its subkeys stay
        Public Sub Delete(ByVal section As String, ByVal key As String)
            ' Each ?. stops quietly when the section, key or attribute is missing, so a second
            ' Delete does nothing.
            m_Settings.Element(section)?.Element(key)?.Attribute("Value")?.Remove()
        End Sub

        Private Function ChildElement(ByVal parent As XElement, ByVal name As String) As XElement
            ' The first element with that name is the one returned, whether it existed or was just
            ' added.
            If parent.Element(name) Is Nothing Then parent.Add(New XElement(name))
            Return parent.Element(name)
        End Function

    End Module

End Namespace
