''' <summary>
''' Zip direction: compress is 0 and decompress is 1.
''' </summary>
Public Enum eZipXML
    Comprime = 0
    Descomprime = 1

End Enum
