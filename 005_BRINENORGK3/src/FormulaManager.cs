/*
 * Keeps a list of named formula strings in a BindingList, so that controls bound to it see
 * additions, removals and formula edits. Add and FromWorkspace build FormulaPair objects and
 * append them, Remove deletes by name, and ToWorkspace and FromWorkspace convert between the list
 * and a name-to-formula dictionary.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
namespace BRINENOR.GK3
{
    [SuppressUnmanagedCodeSecurity]
    class FormulaManager
    {
        /// <summary>
        /// Created once in the constructor and never replaced, so a binding to this list stays
        /// valid for the manager's lifetime.
        /// </summary>
        public BindingList<FormulaPair> Formulae
        {
            get;
            
            private set;
        }

        public FormulaManager()
        {
            Formulae = new BindingList<FormulaPair>();
        }

        /// <summary>
        /// Add does not check for an existing name, so two pairs can share one. The new pair is
        /// returned so the caller can edit its formula later.
        /// </summary>
        public FormulaPair Add(string name, string formula)
        {
            var formulaPair = new FormulaPair(name, formula);
            Formulae.Add(formulaPair);
            return formulaPair;
        }

        /// <summary>
        /// Only the first pair whose name matches exactly is removed, and an unknown name is
        /// ignored without error.
        /// </summary>
        public void Remove(string name)
        {
            var formula = Formulae.FirstOrDefault(x => x.Name == name);
            if (formula == null)
                return;
            Formulae.Remove(formula);
        }

        /// <summary>
        /// ToDictionary throws ArgumentException when two pairs share a name, which Add and
        /// FromWorkspace both allow.
        /// </summary>
        public Dictionary<string, string> ToWorkspace()
        {
            return Formulae.ToDictionary(x => x.Name, x => x.Formula);
        }

        /// <summary>
        /// The entries are appended to the existing list without clearing it. A null formula makes
        /// the FormulaPair constructor throw partway through, and the entries added before it stay
        /// in the list.
        /// </summary>
        public void FromWorkspace(Dictionary<string, string> formulae)
        {
            // Contains multiple calls to add, to inform any bound queries
            foreach (var x in formulae.Select(x => new FormulaPair(x.Key, x.Value)))
                Formulae.Add(x);
        }

        public class FormulaPair : INotifyPropertyChanged
        {
            public const string FormulaPropertyName = "Formula";

            readonly string _name;

            string _formula;

            public string Name
            {
                get
                {
                    return _name;
                }
            }

            public string Formula
            {
                get
                {
                    return _formula;
                }
                set
                {
                    // Assigning the same value raises no PropertyChanged, so bound views are not
                    // refreshed for nothing.
                    if (_formula == value)
                        return;
                    _formula = value;
                    OnPropertyChanged(FormulaPropertyName);
                }
            } 

            public FormulaPair(string name, string formula)
            {
                if (name == null)
                    throw new ArgumentNullException("name");
                if (formula == null)
                    throw new ArgumentNullException("formula");
                
                _name = name;
                _formula = formula;
            }

            public event PropertyChangedEventHandler PropertyChanged;

            void OnPropertyChanged(string propertyName)
            {
                var handler = PropertyChanged;
                if (handler != null) 
                    handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
