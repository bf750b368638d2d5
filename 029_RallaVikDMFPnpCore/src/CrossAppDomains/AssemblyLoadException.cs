/*
 * Exception that keeps its message both in the base Message and in a settable ErrorMessage
 * property, and supports serialization; when it is rebuilt from serialized data, ErrorMessage is
 * read back from the stored "Message" entry.
 */
using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.PnpCore.CrossAppDomains
{
  [Serializable]
  public sealed class AssemblyLoadException : Exception, ISerializable
  {
    #region Properties

    public string ErrorMessage { get; set; }

    #endregion Properties

    #region Constructors

    /// <summary>
    /// Leaves ErrorMessage null; only the message constructor and deserialization set it.
    /// </summary>
    public AssemblyLoadException()
      : base()
    {
    }

    public AssemblyLoadException(string message)
      : base(message)
    {
      ErrorMessage = message;
    }

    /// <summary>
    /// Used by the serializer; base(info, context) restores the standard exception fields before
    /// ErrorMessage is read.
    /// </summary>
    private AssemblyLoadException(SerializationInfo info, StreamingContext context)
      : base(info, context)
    {
      if (info != null)
      {
        ErrorMessage = info.GetString("Message");
      }
    }

    public override void GetObjectData(SerializationInfo info, StreamingContext context)
    {
      base.GetObjectData(info, context);

      if (info != null)
      {
        ErrorMessage = info.GetString("Message");
      }
    }

    #endregion Constructors

  }
}
