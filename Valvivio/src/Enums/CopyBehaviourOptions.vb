' Merge 0, Overwrite 1 and DoNothing 2, each with a same-named description key. Merge is the
' default value.
Namespace Enums
Public Enum CopyBehaviourOptions
    <LocalizedDescription("Merge", GetType(My.Resources.EnumResource))> Merge = 0
    <LocalizedDescription("Overwrite", GetType(My.Resources.EnumResource))> Overwrite = 1
    <LocalizedDescription("DoNothing", GetType(My.Resources.EnumResource))> DoNothing = 2
End Enum
End Namespace
