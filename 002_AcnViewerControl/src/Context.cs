/*
 * Holds one shared User and one Database, each created once and read through static properties.
 */
namespace AcnViewerControl
{
    static class Context
    {
        private static User _user = new User();
        public static User User { get { return _user; } }

        private static Database _database = new Database();
        public static Database Database { get { return _database; } }
    }
}
