' Defines the MP4 sink options, with NONE as zero and CHROMEHACK as one.
Imports solrenor.cConvert
Imports belnotec.cCommon
Imports belnotec.cBit

Public Enum MP4SINKOPTIONS
    NONE = 0
    CHROMEHACK = 1
End Enum
