' Stand-in for the LockStar PK SDK's SKCONTROLDATA structure (LTPKAPI.DLL), declared by
' src/LockStar.Api.vb. Nothing reads its members, so it is the smallest structure that compiles.
Public Structure SKCONTROLDATA
    Public Data As Integer
End Structure
