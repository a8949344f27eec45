' Shares one module-level dbPacket, ConfigTemp, which starts as Nothing.
Option Strict On
Module devCommon

    Public ConfigTemp As UCClient.dbPacket = Nothing

End Module
