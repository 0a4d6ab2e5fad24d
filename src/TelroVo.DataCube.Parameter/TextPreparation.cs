/*
 * Copies a text file to a new file while replacing every registered search string with its
 * replacement, streaming the input in blocks of characters instead of loading it whole. Callers
 * register pairs with AddReplacement and then call Replace, which sorts the pairs longest first,
 * so a longer search string wins over a shorter one that starts at the same position. Each block
 * is scanned from left to right: matched text is written as its replacement and all other
 * characters pass through unchanged. The unscanned end of each block is carried into the next one,
 * so matches that cross a block boundary are still found. The same encoding is used for reading
 * and for writing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    public class TextPreparation
    {
        /// <summary>
        /// Pairs of search text and replacement text. An empty replacement deletes the matched
        /// text.
        /// </summary>
        private List<Tuple<string, string>> wordsToChange = new List<Tuple<string, string>>();
        /// <summary>
        /// Sizes all three character buffers, so it bounds how much output one pass can produce
        /// before that output is written to the file.
        /// </summary>
        public int BlockSize { get; set; } = 100000;

        public void AddReplacement(string oldValue, string newValue)
        {
            // Duplicate search texts are kept. After sorting, the one added last is tried first
            // among pairs of equal length.
            wordsToChange.Add(new Tuple<string, string>(oldValue, newValue));
        }

        private void SortList()
        {
            // The OrderBy is stable and the Reverse is applied afterwards, so pairs added as "a",
            // "abc", "ab" end up ordered "abc", "ab", "a".
            wordsToChange = (from s in wordsToChange orderby s.Item1.Length select s).Reverse().ToList();
        }

        //Spezielles für su7
        public void Replace(string path, string newPath, Encoding encoding)
        {
            // Sorting must happen first, because maxWord below takes the length of element 0 as
            // the longest search text.
            SortList();

            // Opens the output file with append set to false, so an existing file at newPath is
            // overwritten.
            StreamWriter writer = new StreamWriter(newPath, false, encoding);

            int blockSize = BlockSize;
            char[] writeBuff = new char[blockSize];
            char[] readBuff1 = new char[blockSize];
            char[] readBuff2 = new char[blockSize];

            char[] readBuff = readBuff1;
            char[] nextBuff = readBuff2;
            // The two read buffers alternate: the unscanned tail of one buffer is copied to the
            // start of the other before the next read.
            char[][] iAndOBuff = { readBuff1, readBuff2 };

            int charsRead = 0;

            try
            {
                using (StreamReader reader = new StreamReader(path, encoding))
                {
                    // If no pairs were added, this index throws, and the exception goes to the
                    // catch below.
                    int maxWord = wordsToChange[0].Item1.Length;
                    int writerPos = 0;
                    int readbuffCounter = 0;
                    readBuff = iAndOBuff[readbuffCounter];
                    charsRead = reader.ReadBlock(iAndOBuff[readbuffCounter], 0, blockSize);
                    // The parity of readbuffCounter selects the buffer that receives the next
                    // read.
                    readbuffCounter++;

                    // charsRead counts carried characters plus newly read ones. The loop ends only
                    // when nothing was carried over and nothing more could be read.
                    while (0 < charsRead)
                    {
                        bool writeBufferFullFlag = false;

                        int i = 0;
                        // The scan stops maxWord characters before the end, so i + pos never runs
                        // past the read data, even for the longest search text. The characters
                        // that are not scanned are carried into the next block.
                        for (; i < charsRead - maxWord; i++)
                        {
                            bool equals = true;
                            foreach (Tuple<string, string> tuple in wordsToChange)
                            {
                                int pos = 0;
                                equals = true;
                                foreach (var c in tuple.Item1)
                                {
                                    if (c != readBuff[i + pos++])
                                    {
                                        equals = false;
                                        break;
                                    }
                                }

                                if (equals)
                                {
                                    if (tuple.Item2 != string.Empty)
                                    {
                                        // If the replacement would overflow the write buffer,
                                        // scanning stops with i still at the match. The match is
                                        // then found again in the next block, after the buffer has
                                        // been written out.
                                        if (writerPos + tuple.Item2.Length > blockSize)
                                        {
                                            writeBufferFullFlag = true;
                                            break;
                                        }
                                        else
                                        {
                                            for (int i2 = 0; i2 < tuple.Item2.Length; i2++)
                                            {
                                                writeBuff[writerPos] = tuple.Item2[i2];
                                                writerPos++;
                                            }
                                        }
                                    }
                                    // Moves i to the last matched character; the for loop's i++
                                    // then steps past the match.
                                    i += tuple.Item1.Length - 1;
                                    break;
                                }
                            }

                            if (writeBufferFullFlag)
                                break;

                            if (!equals)
                            {
                                // A character that has no room in the full write buffer is also
                                // carried over instead of being dropped.
                                if (blockSize <= writerPos)
                                    break;

                                writeBuff[writerPos] = readBuff[i];
                                writerPos++;
                            }
                        }

                        // This is true only for the final tail, at most maxWord characters. In
                        // that case the first loop ran zero times, so this loop checks every
                        // position, with a length check for each pair instead of the fixed margin.
                        if (charsRead <= maxWord)
                        {
                            writeBufferFullFlag = false;

                            i = 0;
                            for (; i < charsRead; i++)
                            {
                                bool equals2 = true;
                                foreach (Tuple<string, string> tuple in wordsToChange)
                                {
                                    // The search text cannot fit in the characters left, so it
                                    // cannot match here.
                                    if (tuple.Item1.Length > charsRead - i)
                                        equals2 = false;
                                    else
                                    {
                                        int pos = 0;
                                        equals2 = true;
                                        foreach (var c in tuple.Item1)
                                        {
                                            if (c != readBuff[i + pos++])
                                            {
                                                equals2 = false;
                                                break;
                                            }
                                        }

                                        if (equals2)
                                        {
                                            if (tuple.Item2 != string.Empty)
                                            {
                                                if (writerPos + tuple.Item2.Length > blockSize)
                                                {
                                                    writeBufferFullFlag = true;
                                                    break;
                                                }
                                                else
                                                {
                                                    for (int i2 = 0; i2 < tuple.Item2.Length; i2++)
                                                    {
                                                        writeBuff[writerPos] = tuple.Item2[i2];
                                                        writerPos++;
                                                    }
                                                }
                                            }
                                            i += tuple.Item1.Length - 1;
                                            break;
                                        }
                                    }
                                }

                                if (writeBufferFullFlag)
                                    break;

                                if (!equals2)
                                {
                                    if (blockSize <= writerPos)
                                        break;

                                    writeBuff[writerPos] = readBuff[i];
                                    writerPos++;
                                }
                            }
                        }
                        // read next chars

                        writer.Write(writeBuff, 0, writerPos);
                        // Example with BlockSize 10, "ab"→"X" and input "aabab": the first pass
                        // writes "aX" and stops at i=3, so "ab" is carried over. The next read
                        // returns 0, giving charsRead=2, and the tail pass writes "X", so the
                        // output is "aXX".
                        nextBuff = iAndOBuff[readbuffCounter % 2];

                        int j = 0;
                        for (; j < charsRead - i; j++)
                            nextBuff[j] = readBuff[i + j];
                        // writerPos briefly holds the carried length, which is also the offset for
                        // the next read.
                        writerPos = j;
                        // The read fills only the space after the carried characters.
                        charsRead = reader.ReadBlock(iAndOBuff[readbuffCounter % 2], writerPos, blockSize - writerPos);
                        readbuffCounter++;
                        charsRead = charsRead + writerPos;
                        readBuff = nextBuff;
                        // Resets the output position, because the write buffer was already flushed
                        // above.
                        writerPos = 0;
                    }
                }

                // Closing the writer on success flushes any output that is still buffered.
                writer.Close();
            }
            catch (Exception ex)
            {
                // Errors are shown, the output file is closed, and the error is passed on to the
                // caller.
                MessageBox.Show(ex.Message, "PrepareData");
                writer.Close();
                // Whatever was written before the error remains in the file at newPath.
                throw;
            }
        }
    }
}
