// Stand-in for PPCLists: a persistent AVL tree (Add returns a new tree) and an in-order
// enumerator over its nodes, giving each node's value, its children's values and its balance,
// as the lock key file writer in EPlexIntegration lays the trees out.
using System;
using System.Collections;
using System.Collections.Generic;

namespace PPCLists
{
    public sealed class AvlNode
    {
        internal AvlNode(object key, object value, AvlNode left, AvlNode right)
        {
            Key = key; Value = value; Left = left; Right = right;
            Height = 1 + Math.Max(HeightOf(left), HeightOf(right));
        }
        public object Key { get; }
        public object Value { get; }
        public AvlNode Left { get; }
        public AvlNode Right { get; }
        public int Height { get; }
        /// <summary>Height of the right subtree less that of the left.</summary>
        public int Balance => HeightOf(Right) - HeightOf(Left);
        internal static int HeightOf(AvlNode n) => n?.Height ?? 0;
    }

    /// <summary>An immutable sorted list: Add returns a new list and leaves this one as it was. An existing key takes the new value.</summary>
    public sealed class SortedList
    {
        public SortedList() { }
        SortedList(AvlNode root) { Root = root; }

        public AvlNode Root { get; }

        public SortedList Add(object key, object value)
        {
            if (key == null) throw new ArgumentNullException(nameof(key));
            return new SortedList(Insert(Root, key, value));
        }

        static int Compare(object a, object b) => Comparer.DefaultInvariant.Compare(a, b);

        static AvlNode Insert(AvlNode n, object key, object value)
        {
            if (n == null) return new AvlNode(key, value, null, null);
            int c = Compare(key, n.Key);
            if (c == 0) return new AvlNode(key, value, n.Left, n.Right);
            return c < 0 ? Rebalance(new AvlNode(n.Key, n.Value, Insert(n.Left, key, value), n.Right))
                         : Rebalance(new AvlNode(n.Key, n.Value, n.Left, Insert(n.Right, key, value)));
        }

        static AvlNode RotateLeft(AvlNode n) =>
            new AvlNode(n.Right.Key, n.Right.Value, new AvlNode(n.Key, n.Value, n.Left, n.Right.Left), n.Right.Right);

        static AvlNode RotateRight(AvlNode n) =>
            new AvlNode(n.Left.Key, n.Left.Value, n.Left.Left, new AvlNode(n.Key, n.Value, n.Left.Right, n.Right));

        static AvlNode Rebalance(AvlNode n)
        {
            if (n.Balance > 1)
                return RotateLeft(n.Right.Balance < 0 ? new AvlNode(n.Key, n.Value, n.Left, RotateRight(n.Right)) : n);
            if (n.Balance < -1)
                return RotateRight(n.Left.Balance > 0 ? new AvlNode(n.Key, n.Value, RotateLeft(n.Left), n.Right) : n);
            return n;
        }
    }

    /// <summary>Walks the nodes under a root in key order.</summary>
    public sealed class AvlEnumerator
    {
        readonly AvlNode root;
        readonly List<AvlNode> order = new List<AvlNode>();
        int index = -1;

        public AvlEnumerator(AvlNode root) { this.root = root; Walk(root); }

        void Walk(AvlNode n)
        {
            if (n == null) return;
            Walk(n.Left); order.Add(n); Walk(n.Right);
        }

        public void Reset() => index = -1;
        public bool MoveNext() => ++index < order.Count;

        AvlNode Current => index >= 0 && index < order.Count ? order[index] : throw new InvalidOperationException("The enumerator is not on a node.");

        public object Key => Current.Key;
        /// <summary>The node's value (the user the key belongs to).</summary>
        public object UserID => Current.Value;
        public bool IsRoot => ReferenceEquals(Current, root);
        public object LeftChildValue => Current.Left?.Value;
        public object RightChildValue => Current.Right?.Value;
        public int Balance => Current.Balance;
    }
}
