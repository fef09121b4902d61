/*
 * A null or empty Id makes the user admin, and GetDocuments then leaves results unfiltered by
 * author.
 */
using System;

namespace AcnViewerControl
{
    class User
    {
        public string Id { get; set; }
        public bool IsAdmin { get { return String.IsNullOrEmpty(Id); } }

        public override string ToString()
        {
            return IsAdmin ? "admin" : Id;
        }
    }
}
