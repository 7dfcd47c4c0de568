// Part of the Redemption stand-in (see Session.cs): contents tables and their restrictions.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public interface _IMAPITable
    {
        object Columns { get; set; }
        void GoToFirst();
        object GetRows(int Count);
    }

    /// <summary>
    /// A folder's contents table: one row per message, in folder order, holding the values of the
    /// columns' property tags. PR_ENTRYID (0x0FFF0102) and 0x66700102 give the entry ID as binary.
    /// </summary>
    public class MAPITable : _IMAPITable
    {
        private readonly RDOFolder folder;
        private int[] columns = { 0x0FFF0102 };
        private int position;
        internal Restriction Restriction;

        internal MAPITable(RDOFolder folder)
        {
            this.folder = folder;
            Filter = new TableFilter(this);
        }

        public object Columns
        {
            get { return columns.Cast<object>().ToArray(); }
            set { columns = ((System.Collections.IEnumerable)value).Cast<object>().Select(Convert.ToInt32).ToArray(); }
        }

        public TableFilter Filter { get; private set; }

        private List<MessageData> Rows
        {
            get
            {
                return folder.Data.Messages.Where(m => Restriction == null || Restriction.Match(m)).ToList();
            }
        }

        public int RowCount { get { return Rows.Count; } }

        public void GoToFirst()
        {
            position = 0;
        }

        /// <summary>The next row, or null past the last one.</summary>
        public object GetRow()
        {
            var rows = Rows;
            return position < rows.Count ? Row(rows[position++]) : null;
        }

        /// <summary>Up to Count rows from the current position; an empty array past the last one.</summary>
        public object GetRows(int Count)
        {
            var rows = Rows.Skip(position).Take(Count).Select(Row).ToArray();
            position += rows.Length;
            return rows;
        }

        private object[] Row(MessageData m)
        {
            return columns.Select(tag => (tag >> 16) == 0x0FFF || (tag >> 16) == 0x6670 ? Session.FromHex(m.Id) : m.Props.Get(tag)).ToArray();
        }
    }

    public class TableFilter
    {
        private readonly MAPITable table;
        private Restriction root;

        internal TableFilter(MAPITable table) { this.table = table; }

        public void Clear()
        {
            root = null;
            table.Restriction = null;
        }

        public object SetKind(RestrictionKind Kind)
        {
            return root = Restriction.Create(Kind);
        }

        /// <summary>Applies the restriction built so far to the table's rows.</summary>
        public void Restrict()
        {
            table.Restriction = root;
        }
    }

    public interface IRestrictionAnd
    {
        object Add(RestrictionKind Kind);
    }

    public interface IRestrictionNot
    {
        object SetKind(RestrictionKind Kind);
    }

    public interface IRestrictionProperty
    {
        PropsRelop relop { get; set; }
        int ulPropTag { get; set; }
        object lpProp { get; set; }
    }

    public interface IRestrictionContent
    {
        ContentFuzzyLevel ulFuzzyLevel { get; set; }
        int ulPropTag { get; set; }
        object lpProp { get; set; }
    }

    /// <summary>As in MAPI, a property or content test on a missing property is false.</summary>
    internal abstract class Restriction
    {
        public abstract bool Match(MessageData m);

        public static Restriction Create(RestrictionKind kind)
        {
            switch (kind)
            {
                case RestrictionKind.RES_AND: return new And();
                case RestrictionKind.RES_NOT: return new Not();
                case RestrictionKind.RES_PROPERTY: return new Property();
                // Every kind other than AND, NOT and PROPERTY becomes a content restriction in
                // this stub, while Redemption creates the kind that was asked for.
                default: return new Content();
            }
        }

        private sealed class And : Restriction, IRestrictionAnd
        {
            private readonly List<Restriction> terms = new List<Restriction>();

            public object Add(RestrictionKind Kind)
            {
                var r = Create(Kind);
                terms.Add(r);
                return r;
            }

            public override bool Match(MessageData m) { return terms.All(t => t.Match(m)); }
        }

        private sealed class Not : Restriction, IRestrictionNot
        {
            private Restriction inner;

            public object SetKind(RestrictionKind Kind) { return inner = Create(Kind); }

            public override bool Match(MessageData m) { return inner != null && !inner.Match(m); }
        }

        private sealed class Property : Restriction, IRestrictionProperty
        {
            public PropsRelop relop { get; set; }
            public int ulPropTag { get; set; }
            public object lpProp { get; set; }

            public override bool Match(MessageData m)
            {
                var value = m.Props.Get(ulPropTag) as IComparable;
                if (value == null || lpProp == null) return false;
                int order = value.CompareTo(Convert.ChangeType(lpProp, value.GetType()));
                // Every relop other than RELOP_NE is treated as greater-or-equal here, whereas
                // MAPI gives each relop its own comparison.
                return relop == PropsRelop.RELOP_NE ? order != 0 : order >= 0;
            }
        }

        private sealed class Content : Restriction, IRestrictionContent
        {
            public ContentFuzzyLevel ulFuzzyLevel { get; set; }
            public int ulPropTag { get; set; }
            public object lpProp { get; set; }

            public override bool Match(MessageData m)
            {
                var value = m.Props.Get(ulPropTag);
                var values = value is string[] ? (string[])value : value is string ? new[] { (string)value } : new string[0];
                var comparison = (ulFuzzyLevel & ContentFuzzyLevel.FL_IGNORECASE) != 0 ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
                // Only whole-value equality is tested, case-insensitive with FL_IGNORECASE; the
                // substring and prefix levels that MAPI honours are ignored in this stub.
                return values.Any(v => string.Equals(v, lpProp as string, comparison));
            }
        }
    }
}
