''' <summary>
''' Dictionary files (.dat): lists of UTF-16LE names, with named sections over runs of them.
''' Layout, little-endian:
'''   Int32 itemCount
'''   itemCount times: Int32 byteLength, byteLength bytes of UTF-16LE text (the item's Name)
'''   Int32 sectionCount
'''   sectionCount times: Int32 byteLength, byteLength bytes of UTF-16LE name, Int32 firstItem,
'''   Int32 itemCount
''' A placement file's dictionary holds at item n the model name of record n. helper.dat holds
''' the help tips.
''' </summary>
Module WPL_Dictionary
    ''' <summary>True: model names come from the .txt next to a .wpl instead of its .dat.</summary>
    Public DICTIONARY_TEXT As Boolean = False

    Public Structure Item
        Public Name As Byte()
    End Structure

    ''' <summary>A named run of items: ItemCount items from index FirstItem.</summary>
    Public Structure InfoSection
        Public Name As Byte()
        Public FirstItem As Integer
        Public ItemCount As Integer
    End Structure

    ''' <summary>The items read by the last readBinary(path, allItems, withSections, index).</summary>
    Public dItems As Item()

    Public Function BytesToString(ByVal bytes As Byte()) As String
        If bytes Is Nothing Then Return Nothing
        Return Global.System.Text.Encoding.Unicode.GetString(bytes)
    End Function

    Public Function UnicodeStringToBytes(ByVal text As String) As Byte()
        If text Is Nothing Then Return Nothing
        Return Global.System.Text.Encoding.Unicode.GetBytes(text) ' Global: the parameter text hides the Text namespace
    End Function

    ''' <summary>
    ''' index -1 gives every item; index n gives only item n (an empty array when there is none).
    ''' sections always gets the whole section table. A missing file leaves both unchanged.
    ''' </summary>
    Public Sub readBinary(ByVal path As String, ByVal index As Integer, ByRef items As Item(), ByRef sections As InfoSection())
        If Not IO.File.Exists(path) Then Exit Sub

        Using br As New IO.BinaryReader(IO.File.OpenRead(path))
            Dim all(br.ReadInt32() - 1) As Item
            For i As Integer = 0 To all.Length - 1
                all(i).Name = br.ReadBytes(br.ReadInt32())
            Next

            Dim secs(br.ReadInt32() - 1) As InfoSection
            For i As Integer = 0 To secs.Length - 1
                secs(i).Name = br.ReadBytes(br.ReadInt32())
                secs(i).FirstItem = br.ReadInt32()
                secs(i).ItemCount = br.ReadInt32()
            Next

            If index = -1 Then
                items = all
            ElseIf index >= 0 And index < all.Length Then
                items = New Item() {all(index)}
            Else
                items = New Item() {}
            End If
            sections = secs
        End Using
    End Sub

    ''' <summary>
    ''' Puts into dItems every item (allItems) or only item index; never leaves it Nothing. The
    ''' section table is read and dropped.
    ''' </summary>
    Public Sub readBinary(ByVal path As String, ByVal allItems As Boolean, ByVal withSections As Boolean, ByVal index As Integer)
        Dim items As Item() = New Item() {}
        Dim sections As InfoSection() = Nothing
        If allItems Or index >= 0 Then readBinary(path, If(allItems, -1, index), items, sections)
        dItems = items
    End Sub
End Module
