Namespace ccsAsio
End Namespace
