' Holds one shared dbPacket, which stays Nothing until some code assigns it.
Imports UCClient
Module devCommon
    Public ConfigTemp As dbPacket = Nothing
End Module
