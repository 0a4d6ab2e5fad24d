/*
 * Copies a text file to a new file, replacing each occurrence of registered search strings, and
 * reads and writes in fixed-size blocks so the whole file is never in memory. Callers add pairs
 * with AddReplacement and then call Replace, which orders the pairs longest key first so a longer
 * key wins at a shared start position. Two input buffers alternate, and the unscanned tail of one
 * block is copied to the front of the other, so a key split across a block boundary is still
 * found.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter;

public class TextPreparation
{
    /// <summary>
    /// Length in chars of each input buffer and of the output buffer, so it also caps how much
    /// output is collected before each write.
    /// </summary>
    public int BlockSize { get; set; } = 100000;

    /// <summary>
    /// Search text and replacement text; an empty replacement deletes the match.
    /// </summary>
    private List<Tuple<string, string>> wordsToChange = new List<Tuple<string, string>>();

    public void AddReplacement(string oldValue, string newValue)
    {
        wordsToChange.Add(new Tuple<string, string>(oldValue, newValue));
    }

    private void SortList()
    {
        // OrderBy is stable and Reverse flips ties, so among keys of equal length the one added
        // last is tried first, and a key added twice uses its latest replacement.
        wordsToChange = wordsToChange.OrderBy(x => x.Item1.Length).Reverse().ToList();
    }

    public void Replace(string path, string newPath, Encoding encoding)
    {
        SortList();

        // Created before the try, so a failure here reaches the caller without the message box; an
        // existing file at newPath is overwritten.
        StreamWriter streamWriter = new StreamWriter(newPath, false, encoding);
        int blockSize = BlockSize;
        char[] output = new char[blockSize];
        char[] firstBuffer = new char[blockSize];
        char[] secondBuffer = new char[blockSize];
        char[] current = firstBuffer;
        char[] next = secondBuffer;
        // Two buffers let the carried tail be copied from the current one into the other without
        // overlap.
        char[][] buffers = new char[2][] { firstBuffer, secondBuffer };
        int count = 0;
        try
        {
            using (StreamReader streamReader = new StreamReader(path, encoding))
            {
                // After sorting, the first key is the longest; an empty list throws here and goes
                // through the catch.
                int longestWord = wordsToChange[0].Item1.Length;
                int outputLength = 0;
                int blockIndex = 0;
                current = buffers[blockIndex];
                count = streamReader.ReadBlock(buffers[blockIndex], 0, blockSize);
                blockIndex++;
                while (0 < count)
                {
                    bool outputFull = false;
                    int i;
                    // Stops longestWord chars short of count so every key comparison stays inside
                    // the data read; those chars are carried into the next block. Example with
                    // BlockSize 10 and key "abc": i runs 0 to 6, a match at 6 moves i to 9, and
                    // one char is carried.
                    for (i = 0; i < count - longestWord; i++)
                    {
                        bool matched = true;
                        foreach (Tuple<string, string> replacement in wordsToChange)
                        {
                            int offset = 0;
                            matched = true;
                            string word = replacement.Item1;
                            foreach (char ch in word)
                            {
                                // Ordinal, case-sensitive comparison.
                                if (ch != current[i + offset++])
                                {
                                    matched = false;
                                    break;
                                }
                            }

                            if (matched)
                            {
                                if (replacement.Item2 != string.Empty)
                                {
                                    // If the replacement does not fit, scanning stops with i still
                                    // at the match, so it is retried from the carried text after
                                    // this output is written.
                                    if (outputLength + replacement.Item2.Length > blockSize)
                                    {
                                        outputFull = true;
                                        break;
                                    }
                                    for (int j = 0; j < replacement.Item2.Length; j++)
                                    {
                                        output[outputLength] = replacement.Item2[j];
                                        outputLength++;
                                    }
                                }
                                i += replacement.Item1.Length - 1;
                                break;
                            }
                        }
                        if (outputFull)
                        {
                            break;
                        }

                        if (!matched)
                        {
                            // Output full: the char at i and all after it are carried instead of
                            // copied.
                            if (blockSize <= outputLength)
                            {
                                break;
                            }
                            output[outputLength] = current[i];
                            outputLength++;
                        }
                    }
                    // Reached when at most longestWord chars are left, which after the end of
                    // input is the carried tail; keys longer than what remains are skipped so no
                    // comparison reads past count.
                    if (count <= longestWord)
                    {
                        outputFull = false;
                        i = 0;
                        while (i < count)
                        {
                            bool matched = true;
                            foreach (Tuple<string, string> replacement in wordsToChange)
                            {
                                if (replacement.Item1.Length > count - i)
                                {
                                    matched = false;
                                    continue;
                                }
                                int offset = 0;
                                matched = true;
                                string word = replacement.Item1;
                                foreach (char ch in word)
                                {
                                    if (ch != current[i + offset++])
                                    {
                                        matched = false;
                                        break;
                                    }
                                }

                                if (matched)
                                {
                                    if (replacement.Item2 != string.Empty)
                                    {
                                        if (outputLength + replacement.Item2.Length > blockSize)
                                        {
                                            outputFull = true;
                                            break;
                                        }
                                        for (int k = 0; k < replacement.Item2.Length; k++)
                                        {
                                            output[outputLength] = replacement.Item2[k];
                                            outputLength++;
                                        }
                                    }
                                    i += replacement.Item1.Length - 1;
                                    break;
                                }
                            }
                            if (outputFull)
                            {
                                break;
                            }

                            if (!matched)
                            {
                                if (blockSize <= outputLength)
                                {
                                    break;
                                }
                                output[outputLength] = current[i];
                                outputLength++;
                            }
                            i++;
                        }
                    }
                    streamWriter.Write(output, 0, outputLength);
                    next = buffers[blockIndex % 2];
                    int carried;
                    // Unconsumed chars from i to count move to the start of the other buffer.
                    for (carried = 0; carried < count - i; carried++)
                    {
                        next[carried] = current[i + carried];
                    }
                    outputLength = carried;
                    // Fills the rest of that buffer after the carried chars; once input is
                    // exhausted and nothing is carried, count becomes 0 and the loop ends.
                    int read = streamReader.ReadBlock(buffers[blockIndex % 2], outputLength, blockSize - outputLength);
                    blockIndex++;
                    count = read + outputLength;
                    current = next;
                    outputLength = 0;
                }

            }

            streamWriter.Close();
        }
        catch (Exception ex)
        {
            // Shows the message with caption "PrepareData", closes the writer so partial output is
            // flushed, then rethrows.
            MessageBox.Show(ex.Message, "PrepareData");
            streamWriter.Close();
            throw;
        }
    }
}
