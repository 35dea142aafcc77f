Imports System.Runtime.InteropServices
Imports System.Text

Namespace ResourceStrings

    <StructLayout(LayoutKind.Auto, CharSet:=CharSet.Auto)>
    Friend Class StringTable

        ''' <summary>
        ''' Holds the table bytes. The shared constructor transforms them in place, so every getter
        ''' decodes from the transformed form. Because the field is Friend, other code in the
        ''' assembly can read or change these bytes too.
        ''' </summary>
        Friend Shared _encodedBytes As Byte()
        ''' <summary>
        ''' There is one slot per getter, and the index matches the getter's number. Nothing marks
        ''' an entry that has not been decoded yet.
        ''' </summary>
        Friend Shared _stringCache As String()

        ''' <summary>
        ''' Decodes length bytes starting at offset as UTF-8 and stores the text in slot index
        ''' before returning it, so later calls find it in the cache. The offset and length come
        ''' from the calling getter and must stay inside _encodedBytes, or Encoding.GetString
        ''' throws.
        ''' </summary>
        Private Shared Function DecodeString(index As Integer, offset As Integer, length As Integer) As String
            Dim text As String = Encoding.UTF8.GetString(_encodedBytes, offset, length)
            ' Two threads making a first call at the same time can both decode the same bytes and
            ' both write this slot.
            _stringCache(index) = text
            Return text
        End Function

        Public Shared Function GetString00() As String
            ' The two-argument If evaluates DecodeString only when the slot is Nothing. The first
            ' GetString00 call decodes bytes 0 to 22 and caches them, and later calls return the
            ' cached string without decoding.
            Return If(_stringCache(0), DecodeString(0, 0, 23))
        End Function

        Public Shared Function GetString01() As String
            ' Offsets run back to back. Entry 0 covers bytes 0 to 22, so entry 1 starts at 0 + 23
            ' = 23 and covers bytes 23 to 32. Changing one length means shifting every later
            ' offset.
            Return If(_stringCache(1), DecodeString(1, 23, 10))
        End Function

        Public Shared Function GetString02() As String
            ' 33 = 23 + 10, the first byte after entry 1.
            Return If(_stringCache(2), DecodeString(2, 33, 22))
        End Function

        Public Shared Function GetString03() As String
            Return If(_stringCache(3), DecodeString(3, 55, 12))
        End Function

        Public Shared Function GetString04() As String
            ' Entry 3 covers bytes 55 to 66, so entry 4 starts at 55 + 12 = 67.
            Return If(_stringCache(4), DecodeString(4, 67, 11))
        End Function

        Public Shared Function GetString05() As String
            Return If(_stringCache(5), DecodeString(5, 78, 0))
        End Function

        Public Shared Function GetString06() As String
            ' Entry 6 starts at 78, the same offset as entry 5, because entry 5 spans 0 bytes.
            Return If(_stringCache(6), DecodeString(6, 78, 1))
        End Function

        Public Shared Function GetString07() As String
            ' 79 = 78 + 1, directly after the single byte of entry 6.
            Return If(_stringCache(7), DecodeString(7, 79, 1))
        End Function

        Public Shared Function GetString08() As String
            Return If(_stringCache(8), DecodeString(8, 80, 13))
        End Function

        Public Shared Function GetString09() As String
            Return If(_stringCache(9), DecodeString(9, 93, 22))
        End Function

        Public Shared Function GetString10() As String
            Return If(_stringCache(10), DecodeString(10, 115, 18))
        End Function

        Public Shared Function GetString11() As String
            Return If(_stringCache(11), DecodeString(11, 133, 13))
        End Function

        Public Shared Function GetString12() As String
            Return If(_stringCache(12), DecodeString(12, 146, 18))
        End Function

        Public Shared Function GetString13() As String
            Return If(_stringCache(13), DecodeString(13, 164, 13))
        End Function

        Public Shared Function GetString14() As String
            Return If(_stringCache(14), DecodeString(14, 177, 7))
        End Function

        Public Shared Function GetString15() As String
            ' 184 + 25 = 209, which is where entry 16 begins.
            Return If(_stringCache(15), DecodeString(15, 184, 25))
        End Function

        Public Shared Function GetString16() As String
            Return If(_stringCache(16), DecodeString(16, 209, 2))
        End Function

        Public Shared Function GetString17() As String
            Return If(_stringCache(17), DecodeString(17, 211, 19))
        End Function

        Public Shared Function GetString18() As String
            Return If(_stringCache(18), DecodeString(18, 230, 19))
        End Function

        Public Shared Function GetString19() As String
            ' The 69 bytes from offset 249 end at byte 317, so entry 20 begins at 318.
            Return If(_stringCache(19), DecodeString(19, 249, 69))
        End Function

        Public Shared Function GetString20() As String
            Return If(_stringCache(20), DecodeString(20, 318, 20))
        End Function

        Public Shared Function GetString21() As String
            ' The longest entry: 83 bytes from offset 338 end at byte 420, and entry 22 begins at
            ' 421.
            Return If(_stringCache(21), DecodeString(21, 338, 83))
        End Function

        Public Shared Function GetString22() As String
            Return If(_stringCache(22), DecodeString(22, 421, 78))
        End Function

        Public Shared Function GetString23() As String
            Return If(_stringCache(23), DecodeString(23, 499, 53))
        End Function

        Public Shared Function GetString24() As String
            Return If(_stringCache(24), DecodeString(24, 552, 8))
        End Function

        Public Shared Function GetString25() As String
            Return If(_stringCache(25), DecodeString(25, 560, 17))
        End Function

        Public Shared Function GetString26() As String
            Return If(_stringCache(26), DecodeString(26, 577, 35))
        End Function

        Public Shared Function GetString27() As String
            Return If(_stringCache(27), DecodeString(27, 612, 5))
        End Function

        Public Shared Function GetString28() As String
            Return If(_stringCache(28), DecodeString(28, 617, 26))
        End Function

        Public Shared Function GetString29() As String
            Return If(_stringCache(29), DecodeString(29, 643, 34))
        End Function

        Public Shared Function GetString30() As String
            Return If(_stringCache(30), DecodeString(30, 677, 25))
        End Function

        Public Shared Function GetString31() As String
            Return If(_stringCache(31), DecodeString(31, 702, 4))
        End Function

        Public Shared Function GetString32() As String
            Return If(_stringCache(32), DecodeString(32, 706, 4))
        End Function

        Public Shared Function GetString33() As String
            Return If(_stringCache(33), DecodeString(33, 710, 12))
        End Function

        Public Shared Function GetString34() As String
            Return If(_stringCache(34), DecodeString(34, 722, 17))
        End Function

        Public Shared Function GetString35() As String
            Return If(_stringCache(35), DecodeString(35, 739, 32))
        End Function

        Public Shared Function GetString36() As String
            Return If(_stringCache(36), DecodeString(36, 771, 34))
        End Function

        Public Shared Function GetString37() As String
            Return If(_stringCache(37), DecodeString(37, 805, 29))
        End Function

        Public Shared Function GetString38() As String
            Return If(_stringCache(38), DecodeString(38, 834, 29))
        End Function

        Public Shared Function GetString39() As String
            Return If(_stringCache(39), DecodeString(39, 863, 19))
        End Function

        Public Shared Function GetString40() As String
            Return If(_stringCache(40), DecodeString(40, 882, 2))
        End Function

        Public Shared Function GetString41() As String
            ' GetProgramFilesFolder uses this entry as its Like pattern. The length here counts
            ' UTF-8 bytes, while that method works on characters of the decoded text.
            Return If(_stringCache(41), DecodeString(41, 884, 6))
        End Function

        Public Shared Function GetString42() As String
            ' Only the Length of this entry is used, as the number of characters trimmed from the
            ' program files path.
            Return If(_stringCache(42), DecodeString(42, 890, 6))
        End Function

        Public Shared Function GetString43() As String
            ' This entry is a single byte, so it decodes to exactly one character. ResolveAssembly
            ' cuts the requested name at the first occurrence of that character.
            Return If(_stringCache(43), DecodeString(43, 896, 1))
        End Function

        Public Shared Function GetString44() As String
            ' Entries 44 and 45 are the suffixes for which ResolveAssembly returns Nothing without
            ' searching.
            Return If(_stringCache(44), DecodeString(44, 897, 9))
        End Function

        Public Shared Function GetString45() As String
            Return If(_stringCache(45), DecodeString(45, 906, 10))
        End Function

        Public Shared Function GetString46() As String
            ' Appended to the simple name for every candidate path, so all searched files share
            ' this ending.
            Return If(_stringCache(46), DecodeString(46, 916, 4))
        End Function

        Public Shared Function GetString47() As String
            ' The name of the search-list file that ResolveAssembly reads from the plug-in folder.
            Return If(_stringCache(47), DecodeString(47, 920, 26))
        End Function

        Public Shared Function GetString48() As String
            ' Entries 48, 49 and 50 are replaced in each search-list line by the shared
            ' application data, program files and per-user application data folders, in that
            ' order.
            Return If(_stringCache(48), DecodeString(48, 946, 13))
        End Function

        Public Shared Function GetString49() As String
            Return If(_stringCache(49), DecodeString(49, 959, 13))
        End Function

        Public Shared Function GetString50() As String
            Return If(_stringCache(50), DecodeString(50, 972, 9))
        End Function

        Public Shared Function GetString51() As String
            ' Entries 51 and 52 are folder segments that ResolveAssembly joins into its fallback
            ' paths.
            Return If(_stringCache(51), DecodeString(51, 981, 9))
        End Function

        Public Shared Function GetString52() As String
            ' The last entry ends at 990 + 12 = 1002, so the table must hold at least 1002 bytes
            ' for this getter to succeed.
            Return If(_stringCache(52), DecodeString(52, 990, 12))
        End Function

        ''' <summary>
        ''' Runs once, before the first access to any shared member. The getters therefore always
        ''' see an allocated cache and bytes that have already been transformed.
        ''' </summary>
        Shared Sub New()
            ' VB takes the upper bound here, so this makes 53 slots, numbered 0 through 52, one
            ' per getter. All slots start as Nothing.
            _stringCache = New String(52) {}
            ' The bytes are kept in transformed form and turned back in place by the loop below.
            ' Each getter's offset and length index into the result of that loop.
            _encodedBytes = New Byte() {
                192, 223, 202, 137, 204, 206, 216, 206, 202, 131, 208, 212, 196, 203, 205, 214, 210, 155, 136, 151,
                219, 199, 217, 212, 220, 195, 197, 197, 152, 221, 199, 218, 228, 233, 233, 234, 229, 232, 254, 226,
                247, 237, 228, 241, 244, 232, 231, 224, 233, 232, 182, 243, 237, 240, 242, 239, 247, 224, 229, 253,
                226, 228, 186, 255, 153, 132, 134, 133, 129, 136, 138, 132, 142, 134, 142, 128, 139, 130, 184, 202,
                210, 151, 151, 152, 154, 223, 222, 134, 194, 142, 210, 216, 214, 150, 151, 150, 165, 185, 173, 131,
                154, 141, 142, 140, 150, 128, 136, 145, 147, 133, 136, 140, 137, 147, 248, 137, 191, 184, 185, 253,
                129, 182, 164, 164, 166, 247, 177, 167, 88, 68, 90, 19, 14, 127, 64, 66, 86, 3, 76, 64,
                95, 72, 81, 81, 0, 27, 104, 85, 81, 75, 28, 73, 91, 71, 92, 84, 22, 85, 88, 90,
                105, 96, 50, 41, 75, 125, 126, 98, 112, 35, 111, 98, 101, 114, 118, 118, 52, 94, 106, 107,
                113, 109, 38, 61, 87, 97, 98, 126, 100, 45, 52, 89, 11, 18, 7, 28, 26, 79, 2, 2,
                22, 67, 6, 14, 19, 9, 0, 95, 90, 39, 36, 41, 11, 29, 16, 20, 1, 27, 80, 5,
                25, 87, 18, 28, 38, 46, 104, 105, 116, 111, 5, 35, 52, 34, 44, 40, 34, 103, 34, 44,
                54, 62, 120, 55, 63, 50, 57, 103, 114, 21, 57, 61, 51, 119, 58, 52, 199, 206, 136, 196,
                199, 200, 196, 217, 130, 192, 207, 207, 210, 198, 205, 203, 154, 210, 214, 207, 223, 211, 213, 217,
                146, 208, 216, 208, 196, 214, 215, 193, 239, 249, 251, 165, 174, 224, 254, 173, 228, 234, 236, 228,
                166, 233, 229, 232, 255, 187, 241, 234, 190, 235, 243, 242, 178, 255, 255, 255, 241, 185, 196, 249,
                133, 159, 200, 157, 135, 155, 128, 136, 194, 129, 140, 142, 133, 140, 196, 197, 192, 219, 187, 152,
                144, 216, 136, 221, 149, 150, 132, 209, 130, 159, 145, 213, 190, 162, 188, 165, 171, 239, 174, 161,
                173, 160, 171, 225, 163, 191, 176, 160, 180, 175, 248, 174, 183, 177, 184, 178, 165, 253, 240, 157,
                179, 185, 179, 161, 66, 11, 73, 71, 74, 0, 67, 95, 2, 107, 69, 72, 65, 79, 80, 5,
                91, 73, 93, 25, 74, 80, 83, 29, 81, 95, 95, 66, 83, 23, 64, 90, 42, 113, 109, 123,
                97, 95, 96, 98, 118, 35, 116, 104, 114, 107, 97, 37, 120, 119, 119, 122, 117, 63, 121, 111,
                96, 124, 98, 43, 54, 84, 117, 123, 77, 31, 72, 14, 11, 27, 76, 25, 10, 6, 64, 21,
                15, 19, 8, 0, 90, 25, 20, 22, 29, 20, 92, 31, 19, 16, 27, 81, 16, 5, 27, 24,
                106, 63, 32, 44, 110, 42, 34, 57, 43, 55, 57, 97, 46, 38, 42, 33, 54, 62, 118, 12,
                48, 58, 36, 45, 55, 48, 36, 52, 50, 119, 49, 39, 216, 196, 218, 137, 193, 204, 207, 216,
                208, 208, 128, 214, 206, 194, 202, 133, 202, 215, 215, 205, 202, 214, 210, 218, 146, 210, 144, 197,
                223, 195, 216, 208, 170, 233, 228, 230, 237, 228, 182, 173, 200, 215, 194, 161, 199, 247, 244, 246,
                208, 207, 218, 185, 220, 254, 232, 254, 250, 179, 192, 228, 244, 251, 253, 230, 130, 187, 141, 155,
                131, 134, 159, 158, 139, 140, 142, 193, 130, 130, 138, 140, 159, 159, 216, 154, 140, 154, 157, 137,
                155, 157, 151, 209, 144, 152, 152, 145, 175, 185, 242, 233, 238, 45, 76, 89, 226, 138, 143, 225,
                163, 181, 182, 170, 168, 251, 187, 171, 187, 190, 168, 180, 188, 180, 240, 183, 185, 187, 176, 176,
                88, 17, 8, 124, 64, 74, 84, 93, 71, 64, 84, 68, 66, 7, 65, 87, 72, 84, 74, 25,
                93, 77, 89, 92, 70, 90, 94, 86, 22, 81, 91, 89, 110, 110, 122, 51, 46, 92, 67, 75,
                86, 84, 65, 83, 67, 91, 69, 112, 110, 116, 124, 124, 109, 116, 64, 92, 103, 103, 127, 82,
                87, 83, 70, 54, 73, 65, 41, 42, 47, 43, 45, 14, 3, 7, 44, 14, 5, 6, 16, 12,
                21, 21, 25, 26, 29, 16, 14, 24, 17, 28, 30, 2, 25, 27, 17, 91, 47, 51, 45, 10,
                47, 33, 107, 57, 98, 48, 37, 51, 47, 38, 40, 44, 32, 62, 120, 54, 60, 53, 57, 62,
                38, 115, 36, 62, 118, 49, 61, 57, 207, 145, 136, 234, 207, 193, 139, 217, 130, 208, 197, 211,
                207, 198, 200, 204, 192, 222, 152, 214, 220, 213, 217, 222, 198, 147, 196, 222, 150, 196, 192, 199,
                227, 229, 239, 179, 174, 204, 237, 227, 165, 247, 160, 229, 227, 244, 225, 247, 243, 250, 244, 240,
                228, 250, 188, 251, 224, 252, 253, 177, 240, 254, 248, 240, 208, 203, 171, 136, 128, 200, 152, 205,
                134, 134, 147, 132, 148, 142, 133, 137, 147, 129, 157, 217, 152, 141, 147, 144, 210, 135, 149, 137,
                130, 205, 212, 199, 254, 250, 249, 137, 158, 167, 173, 160, 148, 182, 136, 174, 168, 160, 136, 172,
                180, 179, 213, 211, 244, 247, 164, 229, 228, 250, 240, 249, 174, 239, 226, 252, 6, 5, 90, 76,
                93, 64, 89, 95, 65, 70, 14, 83, 67, 84, 75, 80, 72, 88, 93, 74, 16, 91, 80, 81,
                97, 91, 81, 67, 83, 83, 20, 115, 99, 103, 109, 122, 46, 67, 99, 110, 99, 119, 105, 110,
                104, 116, 42, 108, 116, 114, 61, 105, 108, 112, 123, 111, 115, 126, 116, 112, 98, 118, 49, 48,
                26, 25, 7, 14, 28, 14, 1, 11, 11, 15, 5, 68, 67, 6, 20, 21, 30, 26, 12, 24,
                91, 53, 40, 63, 82, 36, 31, 3, 26, 19, 39, 29, 43, 57, 45, 45, 110, 9, 37, 33,
                39, 48}
            ' XOR with the position and 170 is its own inverse, so applying the loop a second time
            ' would restore the stored form.
            For index As Integer = 0 To _encodedBytes.Length - 1
                ' The index is an Integer. At index 300 the XOR sets bit 8, which gives a value
                ' above 255, and And &HFF drops that bit so CByte does not overflow.
                _encodedBytes(index) = CByte((_encodedBytes(index) Xor index Xor 170) And &HFF)
            Next
        End Sub

    End Class

End Namespace
