namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// One finding of a validation: where it is and what is wrong.
    /// </summary>
    public class ValidityItem
    {
        /// <summary>Id of the item of the data source the finding is about, null for a plain leaf.</summary>
        public string ItemId { get; set; }

        public Severity Severity { get; set; }

        /// <summary>The message shown to the user.</summary>
        public string ItemValidityDescription { get; set; }

        /// <summary>Path of the leaf (data source and leaf).</summary>
        public string Leaf { get; set; }

        public string DataSource { get; set; }

        /// <summary>Path of the leaf inside its item.</summary>
        public string RelativeLeaf { get; set; }
    }
}
