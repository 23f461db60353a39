// Stand-in for the outside Combinatorics library (Combinatorics.dll, namespace Combinatorics.Collections),
// which no registry here serves. Only what Stripe calls: Combinations<T>(items, k, GenerateOption.WithoutRepetition)
// enumerates every k-sized combination of the items, in order, without repetition, each as a List<T>.
using System.Collections;
using System.Collections.Generic;

namespace Combinatorics.Collections
{
    public enum GenerateOption { WithoutRepetition }

    public class Combinations<T> : IEnumerable<IList<T>>
    {
        private readonly List<T> items;
        private readonly int size;

        public Combinations(IList<T> values, int lowerIndex, GenerateOption type)
        {
            items = new List<T>(values);
            size = lowerIndex;
        }

        public IEnumerator<IList<T>> GetEnumerator()
        {
            int n = items.Count, k = size;
            if (k < 0 || k > n) yield break;
            var idx = new int[k];
            for (int i = 0; i < k; i++) idx[i] = i;
            while (true)
            {
                var combination = new List<T>(k);
                foreach (int i in idx) combination.Add(items[i]);
                yield return combination;
                int p = k - 1;
                while (p >= 0 && idx[p] == n - k + p) p--;
                if (p < 0) yield break;
                idx[p]++;
                for (int i = p + 1; i < k; i++) idx[i] = idx[i - 1] + 1;
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
