''' <summary>
''' Operating systems a client can report, as 32-bit unsigned codes with Unknown at 0; the numbering
''' has gaps (such as 6, 16, 17 and 22 to 24), so a raw value may match no member.
''' </summary>
Public Enum ClientOs As UInt32
    Unknown = 0
    Win32 = 1
    Dos = 2
    FreeBsd = 3
    Linux = 4
    BeOs = 5
    Irix = 7
    Vms = 8
    DecUnix = 9
    UnixWare = 10
    Os2 = 11
    HpUx = 12
    NetBsd = 13
    SunOs = 14
    Solaris = 15
    BsdOs = 18
    NextStep = 19
    Sco = 20
    Qnx = 21
    Aix = 25
    MacOsX = 27
    AmigaOs = 28
    OpenBsd = 29
    NetWare = 30
    Mvs = 31
    Ultrix = 32
    RiscOs = 34
    DgUx = 35
    Sinix = 37
    Dynix = 38
    Os390 = 39
    Win16 = 41
    Descracker = 42
    Ps2Linux = 44
    MorphOs = 45
    Win64 = 46
    NetWare6 = 47
    DragonFly = 48
    Haiku = 49
    Android = 50
    Ios = 51
End Enum
