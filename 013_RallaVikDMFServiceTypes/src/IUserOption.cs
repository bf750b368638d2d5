/*
 * Describes a user option with a name, category, index, policy flag and a value held as object;
 * options compare through IEquatable<IUserOption>.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    public interface IUserOption : IEquatable<IUserOption>
    {
        void Reload();

        void Reload(object configurationValue);

        void Update();
        object ValueObject { get; set; }
        string Name { get; set; }
        string DescriptionResourceKey { get; set; }
        bool Policy { get; set; }
        UserOptionCategory Category { get; set; }
        int Index { get; set; }
        object DefaultValue { get; }
    }
}
