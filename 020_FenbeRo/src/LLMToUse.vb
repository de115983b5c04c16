''' <summary>
''' Lists the selectable language models, with GPT4Turbo as 1 and Claude as 2.
''' </summary>
Public Enum LLMToUse
    GPT4Turbo = 1
    Claude = 2
End Enum
