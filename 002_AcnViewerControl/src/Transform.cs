/*
 * Declares an empty Transform class with no members or behaviour.
 */
namespace AcnViewerControl
{
    class Transform
    {
    }
}
