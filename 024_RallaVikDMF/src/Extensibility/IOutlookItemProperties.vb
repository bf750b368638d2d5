Namespace Extensibility

End Namespace
