Public Enum DobokuMasterVersion
    None
    Ver5
End Enum

Public Enum DobokuMasterMode
    ''' <summary>
    ''' 通常 is 1 by order, and 社内 is fixed at 8.
    ''' </summary>
    None
    通常
    社内 = 8
End Enum

Public Enum LicenseType
    None
    Hasp4
    Superpro
    Server
    ''' <summary>
    ''' <para> SDK Pacifica を使用 </para>
    ''' <para> Pasori と互換性あり </para>
    ''' <para> ユーザーデータ領域に保存する </para>
    ''' </summary>
    Pasori
    Cloud
    ''' <summary>
    ''' <para> LockStarPk SDK を使用 </para>
    ''' <para> ユーザーデータ領域に保存する </para>
    ''' </summary>
    LockStarPk = 6
End Enum
