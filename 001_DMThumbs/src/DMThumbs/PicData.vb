Namespace DMThumbs

''' <summary>Size and bytes of the thumbnail being read.</summary>
Public Structure DibInfo
    Public Width As Integer
    Public Height As Integer
    Public AllData() As Byte

    Public Property lImageWidth As Integer
        Get
            Return Width
        End Get
        Set(ByVal value As Integer)
            Width = value
        End Set
    End Property

    Public Property lImageHeight As Integer
        Get
            Return Height
        End Get
        Set(ByVal value As Integer)
            Height = value
        End Set
    End Property

    Public Property CImage As Byte()
        Get
            Return AllData
        End Get
        Set(ByVal value As Byte())
            AllData = value
        End Set
    End Property
End Structure

''' <summary>Reader of the oldest Thumbs.db stream layout: a JPEG whose frame header follows the start marker, after a 28-byte header.</summary>
Public Module PicData
    ''' <summary>Thumbnail being read: width and height from the stream header, JPEG bytes.</summary>
    Public gJPGHeader As DibInfo
    ''' <summary>Pixel rows of the 24-bit DIB layout.</summary>
    Public AllData() As Byte

    ''' <summary>Image from gJPGHeader.AllData; the standard tables (ITU T.81 Annex K) go in where the stream leaves them out. Nothing when it does not decode.</summary>
    Public Function GrabImage() As Image
        Dim data() As Byte = gJPGHeader.AllData
        If data Is Nothing OrElse data.Length < 4 OrElse data(0) <> &HFF OrElse data(1) <> &HD8 Then Return Nothing
        ListThumbs.g_LVT_ImageBytesHR = WithTables(data)
        Try
            Return Image.FromStream(New System.IO.MemoryStream(ListThumbs.g_LVT_ImageBytesHR))
        Catch
            Return Nothing
        End Try
    End Function

    Private Function WithTables(ByVal data() As Byte) As Byte()
        Dim pos As Integer = 2
        Dim hasDqt, hasDht As Boolean
        Do While pos + 4 <= data.Length AndAlso data(pos) = &HFF
            Select Case data(pos + 1)
                Case &HDA
                    Exit Do
                Case &HDB
                    hasDqt = True
                Case &HC4
                    hasDht = True
            End Select
            pos += 2 + data(pos + 2) * 256 + data(pos + 3)
        Loop
        If (hasDqt And hasDht) OrElse pos + 4 > data.Length OrElse data(pos) <> &HFF Then Return data

        Dim tables As New List(Of Byte)
        If Not hasDqt Then tables.AddRange(StdDqt)
        If Not hasDht Then tables.AddRange(StdDht)
        Dim result(data.Length + tables.Count - 1) As Byte
        Array.Copy(data, result, pos)
        tables.CopyTo(result, pos)
        Array.Copy(data, pos, result, pos + tables.Count, data.Length - pos)
        Return result
    End Function

    Private ReadOnly StdDqt() As Byte = { _
        &HFF, &HDB, &H00, &H84, &H00, &H10, &H0B, &H0C, &H0E, &H0C, &H0A, &H10, &H0E, &H0D, &H0E, &H12, &H11, &H10, &H13, &H18, _
        &H28, &H1A, &H18, &H16, &H16, &H18, &H31, &H23, &H25, &H1D, &H28, &H3A, &H33, &H3D, &H3C, &H39, &H33, &H38, &H37, &H40, _
        &H48, &H5C, &H4E, &H40, &H44, &H57, &H45, &H37, &H38, &H50, &H6D, &H51, &H57, &H5F, &H62, &H67, &H68, &H67, &H3E, &H4D, _
        &H71, &H79, &H70, &H64, &H78, &H5C, &H65, &H67, &H63, &H01, &H11, &H12, &H12, &H18, &H15, &H18, &H2F, &H1A, &H1A, &H2F, _
        &H63, &H42, &H38, &H42, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, _
        &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, _
        &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63, &H63}
    Private ReadOnly StdDht() As Byte = { _
        &HFF, &HC4, &H01, &HA2, &H00, &H00, &H01, &H05, &H01, &H01, &H01, &H01, &H01, &H01, &H00, &H00, &H00, &H00, &H00, &H00, _
        &H00, &H00, &H01, &H02, &H03, &H04, &H05, &H06, &H07, &H08, &H09, &H0A, &H0B, &H10, &H00, &H02, &H01, &H03, &H03, &H02, _
        &H04, &H03, &H05, &H05, &H04, &H04, &H00, &H00, &H01, &H7D, &H01, &H02, &H03, &H00, &H04, &H11, &H05, &H12, &H21, &H31, _
        &H41, &H06, &H13, &H51, &H61, &H07, &H22, &H71, &H14, &H32, &H81, &H91, &HA1, &H08, &H23, &H42, &HB1, &HC1, &H15, &H52, _
        &HD1, &HF0, &H24, &H33, &H62, &H72, &H82, &H09, &H0A, &H16, &H17, &H18, &H19, &H1A, &H25, &H26, &H27, &H28, &H29, &H2A, _
        &H34, &H35, &H36, &H37, &H38, &H39, &H3A, &H43, &H44, &H45, &H46, &H47, &H48, &H49, &H4A, &H53, &H54, &H55, &H56, &H57, _
        &H58, &H59, &H5A, &H63, &H64, &H65, &H66, &H67, &H68, &H69, &H6A, &H73, &H74, &H75, &H76, &H77, &H78, &H79, &H7A, &H83, _
        &H84, &H85, &H86, &H87, &H88, &H89, &H8A, &H92, &H93, &H94, &H95, &H96, &H97, &H98, &H99, &H9A, &HA2, &HA3, &HA4, &HA5, _
        &HA6, &HA7, &HA8, &HA9, &HAA, &HB2, &HB3, &HB4, &HB5, &HB6, &HB7, &HB8, &HB9, &HBA, &HC2, &HC3, &HC4, &HC5, &HC6, &HC7, _
        &HC8, &HC9, &HCA, &HD2, &HD3, &HD4, &HD5, &HD6, &HD7, &HD8, &HD9, &HDA, &HE1, &HE2, &HE3, &HE4, &HE5, &HE6, &HE7, &HE8, _
        &HE9, &HEA, &HF1, &HF2, &HF3, &HF4, &HF5, &HF6, &HF7, &HF8, &HF9, &HFA, &H01, &H00, &H03, &H01, &H01, &H01, &H01, &H01, _
        &H01, &H01, &H01, &H01, &H00, &H00, &H00, &H00, &H00, &H00, &H01, &H02, &H03, &H04, &H05, &H06, &H07, &H08, &H09, &H0A, _
        &H0B, &H11, &H00, &H02, &H01, &H02, &H04, &H04, &H03, &H04, &H07, &H05, &H04, &H04, &H00, &H01, &H02, &H77, &H00, &H01, _
        &H02, &H03, &H11, &H04, &H05, &H21, &H31, &H06, &H12, &H41, &H51, &H07, &H61, &H71, &H13, &H22, &H32, &H81, &H08, &H14, _
        &H42, &H91, &HA1, &HB1, &HC1, &H09, &H23, &H33, &H52, &HF0, &H15, &H62, &H72, &HD1, &H0A, &H16, &H24, &H34, &HE1, &H25, _
        &HF1, &H17, &H18, &H19, &H1A, &H26, &H27, &H28, &H29, &H2A, &H35, &H36, &H37, &H38, &H39, &H3A, &H43, &H44, &H45, &H46, _
        &H47, &H48, &H49, &H4A, &H53, &H54, &H55, &H56, &H57, &H58, &H59, &H5A, &H63, &H64, &H65, &H66, &H67, &H68, &H69, &H6A, _
        &H73, &H74, &H75, &H76, &H77, &H78, &H79, &H7A, &H82, &H83, &H84, &H85, &H86, &H87, &H88, &H89, &H8A, &H92, &H93, &H94, _
        &H95, &H96, &H97, &H98, &H99, &H9A, &HA2, &HA3, &HA4, &HA5, &HA6, &HA7, &HA8, &HA9, &HAA, &HB2, &HB3, &HB4, &HB5, &HB6, _
        &HB7, &HB8, &HB9, &HBA, &HC2, &HC3, &HC4, &HC5, &HC6, &HC7, &HC8, &HC9, &HCA, &HD2, &HD3, &HD4, &HD5, &HD6, &HD7, &HD8, _
        &HD9, &HDA, &HE2, &HE3, &HE4, &HE5, &HE6, &HE7, &HE8, &HE9, &HEA, &HF2, &HF3, &HF4, &HF5, &HF6, &HF7, &HF8, &HF9, &HFA}
End Module

''' <summary>Thumbs.db thumbnail decoder under its other name.</summary>
Public Module ThumbDecoder
    Public Function DecodeJpegThumb() As Image
        Return PicData.GrabImage()
    End Function
End Module

''' <summary>Buffers of the thumbnail decoder: decode input (HR) and output (LRG).</summary>
Public Module ListThumbs
    Public g_LVT_ImageBytesHR() As Byte
    Public g_LVT_ImageBytesLRG() As Byte
End Module

End Namespace
