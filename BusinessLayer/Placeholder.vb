Namespace Spatial
End Namespace
