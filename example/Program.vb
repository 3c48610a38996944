''' <summary>
''' Migrates one archive folder: source destination Datentyp logfile [IncludeSubfolders] [DemoMode]
''' [NoKerioFiles], the last three True or False (default False). Prints the result.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim Flag = Function(Index As Integer) Args.Length > Index AndAlso Boolean.Parse(Args(Index))
        Dim Datentyp As Migrate.Engine.Datentyp = [Enum].Parse(GetType(Migrate.Engine.Datentyp), Args(2))
        Dim Result As Boolean = New Migrate.Engine().Migrate(Args(0), Args(1), Datentyp, Flag(4), Args(3), Flag(5), Flag(6))
        Console.WriteLine(Result)
        Return If(Result, 0, 1)
    End Function

End Module
