/*
 * Seat occupant kinds backed by int: Empty 0, Male 1, Female 2, Child 3.
 */
namespace ATRConfig
{
    public enum SeatType : int
    {
        Empty,
        Male,
        Female,
        Child,
    }
}
