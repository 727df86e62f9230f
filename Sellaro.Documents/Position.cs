/*
 * A mutable X/Y point with a copy constructor and an addition operator that returns a new
 * Position, leaving both operands unchanged.
 */
using System;

namespace Sellaro.Documents
{
    [Serializable]
    public class Position
    {
        public Position()
        {
        }

        public Position(float x, float y)
        {
            X = x;
            Y = y;
        }

        public Position(Position copyFrom)
        {
            X = copyFrom.X;
            Y = copyFrom.Y;
        }
        public float X { get; set; }
		public float Y { get; set; }

        /// <summary>
        /// Adds component by component: (1,2) + (3,4) gives (4,6).
        /// </summary>
        public static Position operator+(Position p1, Position p2)
        {
            return new Position(p1.X + p2.X, p1.Y + p2.Y);
        }
    }
}
