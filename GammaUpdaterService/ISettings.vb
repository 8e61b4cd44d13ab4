Option Explicit On

''' <summary>
''' Settings store contract: save, read, and exchange values as a string dictionary.
''' </summary>
Public Interface ISettings


    Function GetDictionary() As Dictionary(Of String, String)

    Sub StampDictionary(dic As Dictionary(Of String, String))

    Sub StampDictionary()

    Sub Save()

    Sub Read()

End Interface
