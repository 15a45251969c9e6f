/*
 * Records one annotation on a span of formula text: a set of boolean flags, an expected and an
 * actual token type, names of missing arguments, and a start position with a length. Start uses
 * its own Position struct so that it carries only a line and a column.
 */
using System.Collections.Generic;
using GOLD;

namespace BRINENOR.FormulaMaster
{
    public class Annotation
    {
        public bool IsUnknownIdentifier { get; set; }
        public bool IsDuplicateArgument { get; set; }
        public bool IsArgumentRequired { get; set; }
        public bool IsForFunction { get; set; }
        public bool IsRightParenthesis { get; set; }
        public bool IsArgumentExtra { get; set; }
        public bool IsUnexpectedIdentifier { get; set; }

        public TokenType ExpectedToken { get; set; }
        public IEnumerable<string> MissingArguments { get; set; }
        public TokenType TokenType { get; set; }

        public Position Start { get; set; }
        public int Length { get; set; }

        [System.Diagnostics.DebuggerDisplay("Line={Line}, Column={Column}")]
        public struct Position
        {
            public int Line { get; set; }
            public int Column { get; set; }

            public Position(GOLD.Position x)
                : this()
            {
                this.Line = x.Line;
                this.Column = x.Column;
            }

            /// <summary>
            /// Lets a GOLD parser position be assigned straight to Start, copying its Line and
            /// Column into a new struct.
            /// </summary>
            public static implicit operator Position(GOLD.Position p)
            {
                return new Position(p);
            }
        }
    }
}
