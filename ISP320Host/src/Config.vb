''' <summary>
''' Settings that can be loaded again. SPIFlashClass implements it itself.
''' </summary>
Public Interface IConfig
    Sub Reload()
End Interface

''' <summary>
''' Settings that hold an ID code which can be reset to its default.
''' </summary>
Public Interface IIdInit
    Sub IdInit()
End Interface

''' <summary>
''' Base of the settings classes of each MCU family.
''' </summary>
<Serializable()> _
Public MustInherit Class ConfigBase
End Class
