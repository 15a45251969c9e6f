// Stand-in for the GOLD parser engine that part 003 (BRINENOR.FormulaMaster) calls. Only the
// types and members 003 uses are here. See Parser.cs for how the grammar tables are read.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace GOLD
{
    public enum ParseMessage
    {
        TokenRead,
        Reduction,
        Accept,
        NotLoadedError,
        LexicalError,
        SyntaxError,
        GroupError,
        InternalError
    }

    internal enum SymbolType
    {
        Nonterminal,
        Content,
        Noise,
        End,
        Error
    }

    /// <summary>A place in the source text; line and column count from 0.</summary>
    public class Position
    {
        internal Position(int line, int column)
        {
            Line = line;
            Column = column;
        }

        public int Line { get; private set; }
        public int Column { get; private set; }
    }

    public class Symbol
    {
        private readonly int _tableIndex;

        internal Symbol(int tableIndex, string name, SymbolType type, Regex pattern)
        {
            _tableIndex = tableIndex;
            Name = name;
            Type = type;
            Pattern = pattern;
        }

        internal string Name { get; private set; }
        internal SymbolType Type { get; private set; }
        /// <summary>What a terminal matches, anchored at the reading point.</summary>
        internal Regex Pattern { get; private set; }

        public int TableIndex()
        {
            return _tableIndex;
        }

        /// <summary>The name, quoted where it is punctuation, as in error messages.</summary>
        internal string Text()
        {
            return Type != SymbolType.Content || Regex.IsMatch(Name, @"^[A-Za-z]\w*$") ? Name : "'" + Name + "'";
        }
    }

    public class SymbolList
    {
        private readonly List<Symbol> _symbols;

        internal SymbolList(IEnumerable<Symbol> symbols)
        {
            _symbols = symbols.ToList();
        }

        public string Text()
        {
            return string.Join(", ", _symbols.Select(s => s.Text()));
        }
    }

    public class Production
    {
        private readonly int _tableIndex;

        internal Production(int tableIndex, Symbol head, Symbol[] handle)
        {
            _tableIndex = tableIndex;
            Head = head;
            Handle = handle;
        }

        internal Symbol Head { get; private set; }
        internal Symbol[] Handle { get; private set; }

        public int TableIndex()
        {
            return _tableIndex;
        }
    }

    /// <summary>
    /// A terminal read from the source (Data is its text) or a reduced nonterminal (Data is its
    /// Reduction).
    /// </summary>
    public class Token
    {
        private readonly Position _position;

        internal Token(Symbol parent, object data, Position position)
        {
            Parent = parent;
            Data = data;
            _position = position;
        }

        public Symbol Parent { get; private set; }
        public object Data { get; private set; }

        public Position Position()
        {
            return _position;
        }
    }

    /// <summary>One application of a production: its handle's tokens, in source order.</summary>
    public class Reduction
    {
        private readonly Token[] _tokens;

        internal Reduction(Production parent, Token[] tokens)
        {
            Parent = parent;
            _tokens = tokens;
        }

        public Production Parent { get; private set; }
        public object Tag { get; set; }

        public Token this[int index]
        {
            get { return _tokens[index]; }
        }
    }
}
