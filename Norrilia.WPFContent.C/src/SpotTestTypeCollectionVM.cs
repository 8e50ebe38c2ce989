/*
 * Wraps a spot test type collection model for binding. It caches the name and comments and writes
 * each edit straight back to the model whenever the value actually changes.
 */
using Norrilia.Common;
using LORDATIX;

namespace Norrilia.WPFContent
{
    public sealed class SpotTestTypeCollectionVM : ObservableObject
    {
        string _Comments;
        string _Name = "";
        SpotTestTypeCollection Model { get; }

        public string Name
        {
            get { return _Name; }
            set
            {
                if (SetProperty(ref _Name, value))
                    Model.Name = value;
            }
        }

        public string Comments
        {
            get { return _Comments; }
            set
            {
                if (SetProperty(ref _Comments, value))
                    Model.Comments = value;
            }
        }

        public SpotTestTypeCollectionVM(SpotTestTypeCollection aModel)
        {
            // Copying through the setters writes to the model only when the model value differs
            // from the field's start value: "" for Name, null for Comments.
            Model = aModel;

            Name = Model.Name;
            Comments = Model.Comments;
        }
    }
}
