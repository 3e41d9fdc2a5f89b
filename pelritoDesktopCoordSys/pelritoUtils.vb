Public Module pelritoUtils
End Module
