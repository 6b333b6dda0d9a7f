' Holds a module-wide dbPacket field, ConfigTemp, that starts as Nothing.
Imports UCClient
Module devCommon
    Public ConfigTemp As dbPacket = Nothing

End Module
