namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    ///  Represents a choice value for a list item field.
    /// </summary>
    public interface IFieldChoiceValue
    {
        /// <summary>
        /// Gets the identifier of the choice.
        /// </summary>
        string Id { get; }
        /// <summary>
        /// Gets the name of the choice.
        /// </summary>
        string Value { get; }
    }
}
