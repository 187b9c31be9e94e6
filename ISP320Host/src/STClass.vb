' Serializable settings for ST devices holding an option-byte string and a maximum length, empty
' and zero after construction; IdInit leaves both unchanged.
Imports System.Xml.Serialization

''' <summary>
''' ST マイコン クラス
''' </summary>
<Serializable()> _
Public Class STClass
    Inherits ConfigBase
    Implements IIdInit

#Region " プロパティ "

    Public TxtOptionBytes As String

    '収録するデータ数
    Public TxtOptionBytesMaxLength As Integer

#End Region

#Region " sub "
    Public Sub New()
        TxtOptionBytes = ""

        TxtOptionBytesMaxLength = 0
    End Sub

    Public Sub IdInit() Implements IIdInit.IdInit

    End Sub
#End Region
End Class
