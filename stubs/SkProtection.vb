' Stand-in for the SkProtection library, the protection-device check (HASP, Sentinel SuperPro,
' license server, Pasori, cloud, LockStar). No device exists here: InitaInitialize finds none,
' File_Check refuses and DH decodes nothing, so no start passes the licence check.
Namespace SkProtection

    Public Class SkProtection_GI
        Private Shared ReadOnly _instance As New SkProtection_GI

        Public Shared ReadOnly Property Instance As SkProtection_GI
            Get
                Return _instance
            End Get
        End Property

        Public Property Registry_Name As String = ""
        Public Property Protection_Program As String = ""
        Public Property Protection_2Code As String = ""
        Public Property Protection_Test As Short
        Public Property Protocol As Short
        Public Property SP_ServerName As Short
        Public Property IPAddress As String = ""
        Public Property Protection_WithOut As String = ""
        Public Property Protection_FilePath As String = ""
        Public ReadOnly Property Protection_Type As Integer
        Public ReadOnly Property Protection_Code As Integer
        Public ReadOnly Property Protection_Mode As Integer
        Public ReadOnly Property User_Name As String = ""
        Public ReadOnly Property User_Code As Integer
        Public ReadOnly Property User_ID As Integer
        Public ReadOnly Property User_Password As Integer
        Public ReadOnly Property ProKubu As Integer
        Public ReadOnly Property ProSeki As Integer
        Public ReadOnly Property ProYomi As Integer
        Public ReadOnly Property ProUnit As Integer
        Public ReadOnly Property ProSekou As Integer
        Public ReadOnly Property ProCO2 As Integer
        Public ReadOnly Property ProWebK As Integer
        Public ReadOnly Property ProSyobun As Integer
        Public ReadOnly Property ProInnsatu As Integer
        Public ReadOnly Property ProKihon As Integer
        Public ReadOnly Property ProAllSet As Integer
        Public ReadOnly Property ProKiniriHaccyuuEtsuran As Integer
        Public ReadOnly Property ProJidoSekisan As Integer
        Public ReadOnly Property ProHikaku As Integer
        Public ReadOnly Property BukaNen As String()
        Public ReadOnly Property BukaKou As String()
        Public ReadOnly Property KisoTan As String()
        Public ReadOnly Property Encryption_key0 As String = ""
        Public ReadOnly Property Encryption_key1 As String = ""
        Public ReadOnly Property Encryption_key2 As String = ""

        ''' <summary>Looks for a protection device: there is none here.</summary>
        Public Function InitaInitialize(ByRef Message As String, ByVal Mode As Integer) As Boolean
            Message = "プロテクト装置が見つかりません。"
            Return False
        End Function

        ''' <summary>
        ''' This stub always fails with the not-found message, while the library asks a Sentinel
        ''' SuperPro key.
        ''' </summary>
        Public Function Superpro_Get(ByVal Count As Integer, ByRef Message As String, ByVal Mode As Integer) As Boolean
            Message = "プロテクト装置が見つかりません。"
            Return False
        End Function

        ''' <summary>
        ''' This does nothing in the stub, while the library releases a SuperPro licence.
        ''' </summary>
        Public Sub Superpro_ReleaseLicense()
        End Sub

        ''' <summary>
        ''' This stub always fails with the not-found message, while the library asks a licence
        ''' server.
        ''' </summary>
        Public Function Server_Get(ByVal Count As Integer, ByRef Message As String) As Boolean
            Message = "プロテクト装置が見つかりません。"
            Return False
        End Function

        ''' <summary>Checks the protection file; without a device it always refuses (0, never -1).</summary>
        Public Function File_Check(ByRef Message As String) As Integer
            Message = "プロテクトファイルが不正です。"
            Return 0
        End Function
    End Class

    Public Class SkProtection
        ''' <summary>Decodes a hidden protection string; the stand-in decodes nothing.</summary>
        Public Shared Function DH(ByVal Mode As Integer, ByVal Mask As Integer, ByVal Text As String) As String
            Return String.Empty
        End Function
    End Class

End Namespace
