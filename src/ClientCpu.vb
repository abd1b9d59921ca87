''' <summary>
''' Processor types a client can report, as 32-bit unsigned codes numbered without gaps from 0
''' (Unknown) to 23.
''' </summary>
Public Enum ClientCpu As UInt32
    Unknown = 0
    X86 = 1
    PowerPC = 2
    Mips = 3
    Alpha = 4
    PaRisc = 5
    M68K = 6
    Sparc = 7
    Sh4 = 8
    Power = 9
    Vax = 10
    Arm = 11
    M88K = 12
    Ia64 = 13
    S390 = 14
    S390X = 15
    Descracker = 16
    Amd64 = 17
    CellBe = 18
    Cuda = 19
    AtiStream = 20
    OpenCl = 21
    Arm64 = 22
    Ppc64 = 23
End Enum
