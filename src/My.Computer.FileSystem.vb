Namespace My.Computer

    ''' <summary>
    ''' My.Computer.FileSystem für .NET ohne My.Computer: die geteilten Methoden von
    ''' Microsoft.VisualBasic.FileIO.FileSystem.
    ''' </summary>
    Friend Class FileSystem
        Inherits Microsoft.VisualBasic.FileIO.FileSystem
    End Class

End Namespace
