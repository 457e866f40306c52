Namespace TELTAREL

End Namespace
