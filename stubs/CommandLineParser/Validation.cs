// Stands in for the certification attributes of the CommandLineParser library
// (namespace CommandLineParser.Validation): only the two group rules RunElevation uses.
using System;
using System.Collections.Generic;
using System.Linq;
using CommandLineParser.Arguments;

namespace CommandLineParser.Validation
{
    /// <summary>
    /// A rule on which arguments may be used together; a broken rule fails the parse with
    /// Description as its message.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public abstract class ArgumentCertification : Attribute
    {
        public string Description { get; set; }

        internal abstract bool Certify(List<Argument> used);

        /// <summary>
        /// How many of the comma-separated short or long names in the group were used.
        /// </summary>
        protected static int CountUsed(string group, List<Argument> used)
        {
            return group.Split(',').Select(n => n.Trim()).Count(
                name => used.Any(a => a.ShortName.ToString() == name || a.LongName == name));
        }
    }

    /// <summary>
    /// Arguments of the first group and of the second must not be used together.
    /// </summary>
    public class DistinctGroupsCertification : ArgumentCertification
    {
        private readonly string group1;
        private readonly string group2;

        public DistinctGroupsCertification(string group1, string group2)
        {
            this.group1 = group1;
            this.group2 = group2;
        }

        internal override bool Certify(List<Argument> used)
        {
            return CountUsed(this.group1, used) == 0 || CountUsed(this.group2, used) == 0;
        }
    }

    public enum EArgumentGroupCondition
    {
        OneOreNoneUsed
    }

    /// <summary>
    /// OneOreNoneUsed, the only condition: at most one argument of the group is used.
    /// </summary>
    public class ArgumentGroupCertification : ArgumentCertification
    {
        private readonly string group;

        public ArgumentGroupCertification(string group, EArgumentGroupCondition condition)
        {
            this.group = group;
        }

        internal override bool Certify(List<Argument> used)
        {
            return CountUsed(this.group, used) <= 1;
        }
    }
}
