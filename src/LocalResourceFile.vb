Imports System.IO

''' <summary>
''' 本地的一个资源文件（如 mods 中的 Mod）。
''' </summary>
Public Class LocalResourceFile

    Private ReadOnly FilePath As String

    Public Sub New(Path As String)
        FilePath = Path
    End Sub

    ''' <summary>
    ''' CurseForge 用于匹配文件的指纹：去掉字节 9、10、13、32 后的文件内容的 MurmurHash2（种子为 1）。
    ''' </summary>
    Public ReadOnly Property CurseForgeHash As UInteger
        Get
            ' The whole file is read into memory, and the length and blocks below use the filtered
            ' bytes, not the file size.
            Dim Data = File.ReadAllBytes(FilePath).Where(Function(b) b <> 9 AndAlso b <> 10 AndAlso b <> 13 AndAlso b <> 32).ToArray()
            ' Products are taken modulo 2^32 through ULong, since Visual Basic checks UInteger
            ' overflow.
            Const M As ULong = &H5BD1E995UL
            Dim Hash As ULong = 1UL Xor CULng(Data.Length)
            Dim Index = 0
            Do While Data.Length - Index >= 4
                ' Each block is four bytes read in machine byte order.
                Dim K As ULong = BitConverter.ToUInt32(Data, Index)
                ' K and M are both below 2^32, so each product fits in a ULong before the mask
                ' cuts it back to 32 bits.
                K = (K * M) And &HFFFFFFFFUL
                K = K Xor (K >> 24)
                K = (K * M) And &HFFFFFFFFUL
                Hash = ((Hash * M) And &HFFFFFFFFUL) Xor K
                Index += 4
            Loop
            ' The tail has 0 to 3 bytes. For example, 7 bytes give one block and a tail of 3, and
            ' bytes 6, 5 and 4 are mixed in with shifts of 16, 8 and 0.
            Dim Rest = Data.Length - Index
            If Rest > 0 Then
                If Rest = 3 Then Hash = Hash Xor (CULng(Data(Index + 2)) << 16)
                If Rest >= 2 Then Hash = Hash Xor (CULng(Data(Index + 1)) << 8)
                Hash = ((Hash Xor Data(Index)) * M) And &HFFFFFFFFUL
            End If
            ' The final mixing shifts by 13 and then 15, with a multiply by M in between.
            Hash = Hash Xor (Hash >> 13)
            Hash = (Hash * M) And &HFFFFFFFFUL
            Return CUInt(Hash Xor (Hash >> 15))
        End Get
    End Property

End Class
