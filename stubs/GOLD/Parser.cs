// Stand-in for the GOLD parser engine's Parser, as part 003 (BRINENOR.FormulaMaster) calls it.
// Instead of a compiled table file it reads a plain listing of the grammar: the symbols in table
// order, with a regular expression for each terminal, and the productions in table order (003's
// Resources/formula.tables.txt). LoadTables builds the LALR(1) tables from that listing; Parse
// then does one step per call and hands out every reduction bottom-up, children before parents.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace GOLD
{
    public class Parser
    {
        private enum ActionType { Shift, Reduce, Accept }

        private struct LRAction
        {
            public ActionType Type;
            public int Target;
        }

        private Symbol[] _symbols;
        private Production[] _productions;
        private Symbol _end, _error;
        private Dictionary<int, LRAction>[] _actions;
        private Dictionary<int, int>[] _gotos;

        private string _input = "";
        private int _offset, _line, _column;
        private readonly Stack<KeyValuePair<int, Token>> _stack = new Stack<KeyValuePair<int, Token>>();
        private Token _lookahead;
        private Reduction _reduction;
        private SymbolList _expected = new SymbolList(new Symbol[0]);

        /// <summary>The last reduction; on Accept, the reduction of the start symbol.</summary>
        public object CurrentReduction
        {
            get { return _reduction; }
        }

        public bool LoadTables(BinaryReader reader)
        {
            _actions = null;
            try
            {
                var start = ReadGrammar(new StreamReader(reader.BaseStream, Encoding.UTF8).ReadToEnd());
                BuildTables(start);
                return true;
            }
            catch (Exception)
            {
                _actions = null;
                return false;
            }
        }

        public bool Open(TextReader reader)
        {
            _input = reader.ReadToEnd();
            _offset = _line = _column = 0;
            _stack.Clear();
            _stack.Push(new KeyValuePair<int, Token>(0, null));
            _lookahead = null;
            _reduction = null;
            return true;
        }

        public ParseMessage Parse()
        {
            if (_actions == null)
                return ParseMessage.NotLoadedError;
            while (true)
            {
                if (_lookahead == null)
                {
                    _lookahead = ReadToken();
                    return _lookahead.Parent == _error ? ParseMessage.LexicalError : ParseMessage.TokenRead;
                }

                int state = _stack.Peek().Key;
                LRAction action;
                if (!_actions[state].TryGetValue(_lookahead.Parent.TableIndex(), out action))
                {
                    _expected = new SymbolList(_actions[state].Keys.OrderBy(s => s).Select(s => _symbols[s]));
                    return ParseMessage.SyntaxError;
                }

                switch (action.Type)
                {
                    case ActionType.Shift:
                        _stack.Push(new KeyValuePair<int, Token>(action.Target, _lookahead));
                        _lookahead = null;
                        break;
                    case ActionType.Accept:
                        _reduction = (Reduction)_stack.Peek().Value.Data;
                        return ParseMessage.Accept;
                    default:
                        var production = _productions[action.Target];
                        var tokens = new Token[production.Handle.Length];
                        for (int i = tokens.Length - 1; i >= 0; i--)
                            tokens[i] = _stack.Pop().Value;
                        _reduction = new Reduction(production, tokens);
                        var head = new Token(production.Head, _reduction, tokens.Length > 0 ? tokens[0].Position() : _lookahead.Position());
                        _stack.Push(new KeyValuePair<int, Token>(_gotos[_stack.Peek().Key][production.Head.TableIndex()], head));
                        return ParseMessage.Reduction;
                }
            }
        }

        /// <summary>The token being looked at: the one that caused an error, or the lookahead.</summary>
        public Token CurrentToken()
        {
            return _lookahead;
        }

        public Position CurrentPosition()
        {
            return _lookahead != null ? _lookahead.Position() : new Position(_line, _column);
        }

        /// <summary>The terminals that the state of the last syntax error could have taken.</summary>
        public SymbolList ExpectedSymbols()
        {
            return _expected;
        }

        /// <summary>
        /// Reads the longest match of any terminal at the reading point, skipping noise; a
        /// character that no terminal matches becomes an Error token.
        /// </summary>
        private Token ReadToken()
        {
            while (true)
            {
                var position = new Position(_line, _column);
                if (_offset == _input.Length)
                    return new Token(_end, "", position);

                Symbol symbol = _error;
                int length = 1;
                foreach (var candidate in _symbols.Where(s => s.Pattern != null))
                {
                    var match = candidate.Pattern.Match(_input, _offset);
                    if (match.Success && match.Length > (symbol == _error ? 0 : length))
                    {
                        symbol = candidate;
                        length = match.Length;
                    }
                }

                string text = _input.Substring(_offset, length);
                foreach (char c in text)
                {
                    if (c == '\n')
                    {
                        _line++;
                        _column = 0;
                    }
                    else
                        _column++;
                }
                _offset += length;
                if (symbol.Type != SymbolType.Noise)
                    return new Token(symbol, text, position);
            }
        }

        /// <summary>
        /// Reads the listing: "Start name", "Symbol index name type [pattern]" (a terminal with no
        /// pattern matches its name) and "Rule index head ::= handle", one a line; "!" starts a
        /// comment line. Returns the start symbol.
        /// </summary>
        private Symbol ReadGrammar(string text)
        {
            var symbols = new List<Symbol>();
            var productions = new List<Production>();
            var byName = new Dictionary<string, Symbol>();
            string start = null;
            foreach (var line in text.Split('\n').Select(l => l.Trim()).Where(l => l.Length > 0 && l[0] != '!'))
            {
                var words = Regex.Split(line, @"\s+");
                if (words[0] == "Start")
                {
                    start = words[1];
                    continue;
                }

                int index = int.Parse(words[1]);
                if (index != (words[0] == "Symbol" ? symbols.Count : productions.Count))
                    throw new InvalidDataException("Out of table order: " + line);
                if (words[0] == "Symbol")
                {
                    var type = (SymbolType)Enum.Parse(typeof(SymbolType), words[3]);
                    var pattern = type == SymbolType.Content || type == SymbolType.Noise
                        ? new Regex(@"\G(?:" + (words.Length > 4 ? words[4] : Regex.Escape(words[2])) + ")")
                        : null;
                    var symbol = new Symbol(index, words[2], type, pattern);
                    symbols.Add(symbol);
                    byName.Add(symbol.Name, symbol);
                }
                else if (words[0] == "Rule" && words[3] == "::=" && byName[words[2]].Type == SymbolType.Nonterminal)
                {
                    var handle = words.Skip(4).Select(w => byName[w.Length > 2 && w[0] == '\'' && w[w.Length - 1] == '\'' ? w.Substring(1, w.Length - 2) : w]);
                    productions.Add(new Production(index, byName[words[2]], handle.ToArray()));
                }
                else
                    throw new InvalidDataException("Not understood: " + line);
            }

            _symbols = symbols.ToArray();
            _productions = productions.ToArray();
            _end = _symbols.Single(s => s.Type == SymbolType.End);
            _error = _symbols.Single(s => s.Type == SymbolType.Error);
            return byName[start];
        }

        /// <summary>
        /// Builds the LALR(1) automaton: LR(1) item sets whose states of equal core are merged as
        /// they are found, with lookaheads spread until nothing changes. A conflict is an error.
        /// An item is its production's index times 256 plus the position of its dot.
        /// </summary>
        private void BuildTables(Symbol start)
        {
            int accepting = _productions.Length; // the added production <S'> ::= start
            var heads = _productions.Select(p => p.Head.TableIndex()).Concat(new[] { -1 }).ToArray();
            var handles = _productions.Select(p => p.Handle.Select(s => s.TableIndex()).ToArray())
                .Concat(new[] { new[] { start.TableIndex() } }).ToArray();
            Func<int, bool> isNonterminal = s => _symbols[s].Type == SymbolType.Nonterminal;

            var nullable = new bool[_symbols.Length];
            var first = _symbols.Select(s => new HashSet<int>(isNonterminal(s.TableIndex()) ? new int[0] : new[] { s.TableIndex() })).ToArray();
            // FIRST of handle[from..], and whether all of it can be empty.
            Func<int[], int, HashSet<int>> firstOf = (handle, from) =>
            {
                var result = new HashSet<int>();
                for (int i = from; i < handle.Length; i++)
                {
                    result.UnionWith(first[handle[i]]);
                    if (!nullable[handle[i]])
                        break;
                }
                return result;
            };
            Func<int[], int, bool> nullableFrom = (handle, from) => handle.Skip(from).All(s => nullable[s]);
            for (bool changed = true; changed;)
            {
                changed = false;
                for (int p = 0; p < accepting; p++)
                {
                    int before = first[heads[p]].Count;
                    first[heads[p]].UnionWith(firstOf(handles[p], 0));
                    bool empty = nullableFrom(handles[p], 0);
                    changed |= first[heads[p]].Count != before || empty && !nullable[heads[p]];
                    nullable[heads[p]] |= empty;
                }
            }

            var kernels = new List<Dictionary<int, HashSet<int>>>();
            var closures = new List<Dictionary<int, HashSet<int>>>();
            var transitions = new List<Dictionary<int, int>>();
            var byCore = new Dictionary<string, int>();
            var queue = new Queue<int>();
            var queued = new List<bool>();
            Func<Dictionary<int, HashSet<int>>, int> addState = kernel =>
            {
                string core = string.Join(" ", kernel.Keys.OrderBy(i => i));
                int state;
                if (!byCore.TryGetValue(core, out state))
                {
                    state = kernels.Count;
                    byCore.Add(core, state);
                    kernels.Add(kernel);
                    closures.Add(null);
                    transitions.Add(null);
                    queued.Add(true);
                    queue.Enqueue(state);
                    return state;
                }
                bool grew = false;
                foreach (var item in kernel)
                    grew |= Union(kernels[state][item.Key], item.Value);
                if (grew && !queued[state])
                {
                    queued[state] = true;
                    queue.Enqueue(state);
                }
                return state;
            };

            addState(new Dictionary<int, HashSet<int>> { { accepting << 8, new HashSet<int> { _end.TableIndex() } } });
            while (queue.Count > 0)
            {
                int state = queue.Dequeue();
                queued[state] = false;
                var closure = kernels[state].ToDictionary(i => i.Key, i => new HashSet<int>(i.Value));
                var work = new Stack<int>(closure.Keys);
                while (work.Count > 0)
                {
                    int item = work.Pop(), p = item >> 8, dot = item & 255;
                    if (dot == handles[p].Length || !isNonterminal(handles[p][dot]))
                        continue;
                    var lookahead = firstOf(handles[p], dot + 1);
                    if (nullableFrom(handles[p], dot + 1))
                        lookahead.UnionWith(closure[item]);
                    for (int q = 0; q < accepting; q++)
                    {
                        HashSet<int> known;
                        if (heads[q] != handles[p][dot])
                            continue;
                        if (!closure.TryGetValue(q << 8, out known))
                        {
                            closure.Add(q << 8, new HashSet<int>(lookahead));
                            work.Push(q << 8);
                        }
                        else if (Union(known, lookahead))
                            work.Push(q << 8);
                    }
                }
                closures[state] = closure;
                transitions[state] = closure
                    .Where(i => (i.Key & 255) < handles[i.Key >> 8].Length)
                    .GroupBy(i => handles[i.Key >> 8][i.Key & 255])
                    .ToDictionary(g => g.Key, g => addState(g.ToDictionary(i => i.Key + 1, i => new HashSet<int>(i.Value))));
            }

            var actions = new Dictionary<int, LRAction>[kernels.Count];
            _gotos = new Dictionary<int, int>[kernels.Count];
            for (int state = 0; state < kernels.Count; state++)
            {
                actions[state] = transitions[state].Where(t => !isNonterminal(t.Key))
                    .ToDictionary(t => t.Key, t => new LRAction { Type = ActionType.Shift, Target = t.Value });
                _gotos[state] = transitions[state].Where(t => isNonterminal(t.Key)).ToDictionary(t => t.Key, t => t.Value);
                foreach (var item in closures[state].Where(i => (i.Key & 255) == handles[i.Key >> 8].Length))
                    foreach (int terminal in item.Value)
                    {
                        int p = item.Key >> 8;
                        if (actions[state].ContainsKey(terminal))
                            throw new InvalidDataException("Not LALR(1): conflict on " + _symbols[terminal].Name + " in rule " + p);
                        actions[state].Add(terminal, new LRAction { Type = p == accepting ? ActionType.Accept : ActionType.Reduce, Target = p });
                    }
            }
            _actions = actions;
        }

        private static bool Union(HashSet<int> target, IEnumerable<int> items)
        {
            int before = target.Count;
            target.UnionWith(items);
            return target.Count != before;
        }
    }
}
