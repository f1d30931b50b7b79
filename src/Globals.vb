''' <summary>
''' Shared by Form2 and HillFiscal1: the register models, the device's letter table and the
''' decoded IBFM letters.
''' </summary>
Public Module Globals
    Public Enum eFiscalRegisterType
        FP600
        FP550
        GP
        DP35
        DP25
        DP05
    End Enum

    ''' <summary>
    ''' Device letter code to letter; filled in Form2_Load, read in sp600_DataReceived.
    ''' </summary>
    Public aSlova As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' The two IBFM letters decoded from the last reply.
    ''' </summary>
    Public _SIBFM As String = ""
End Module
