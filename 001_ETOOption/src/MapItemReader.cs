/*
 * Loads a text map file of channel entries into memory and answers lookups on them. The
 * constructor reads the file line by line, ParseLine turns each line into a MapItem by using
 * GetNextToken to cut it at '=' and then at commas, and only lines that parse fully are kept, in
 * file order. A missing file leaves the list empty and raises no error. GetItemNames and the
 * numeric GetItemParams then read that list.
 */
using System;
using System.Collections.Generic;
using System.IO;

internal class MapItemReader
{
    public class MapItem
    {
        public int itemNo;

        public int controlNo;

        public string name;

        public string desc;

        public string key;

        public int node;

        public int index;

        public int subindex;

        public int type;

        public string format;

        public bool isSDO;
    }

    /// <summary>
    /// Filled only in the constructor, so the list does not change afterwards.
    /// </summary>
    private readonly List<MapItem> items;

    public MapItemReader(string filePath)
    {
        items = new List<MapItem>();
        StreamReader streamReader = null;
        try
        {
            string line = null;
            MapItem mapItem = null;
            if (new FileInfo(filePath).Exists)
            {
                streamReader = new StreamReader(filePath);
                while (!streamReader.EndOfStream)
                {
                    line = streamReader.ReadLine();
                    mapItem = new MapItem();
                    // Lines that fail to parse are dropped; a malformed number throws from
                    // Convert.ToInt32 out of the constructor, and the finally still disposes the
                    // reader.
                    if (!ParseLine(line, ref mapItem))
                    {
                        continue;
                    }
                    items.Add(mapItem);
                }
                streamReader.Close();
            }
        }
        finally
        {
            streamReader?.Dispose();
        }
    }

    public List<string> GetItemNames()
    {
        // Names come back in file order, duplicates included.
        List<string> list = new List<string>();
        foreach (MapItem item in items)
        {
            list.Add(item.name);
        }
        return list;
    }

    public bool GetItemParams(uint idx, ref MapItem mapItem)
    {
        bool result = false;
        // Linear search; with duplicate itemNo values the first item in file order wins, and on no
        // match mapItem is left as passed in.
        foreach (MapItem item in items)
        {
            if (item.itemNo == (int)idx)
            {
                mapItem = item;
                return true;
            }
        }
        return result;
    }

    public bool GetItemParams(string itemName, ref MapItem item)
    {
        return false;
    }

    private bool ParseLine(string line, ref MapItem item)
    {
        string token = "";
        // Everything from the first ';' on is a comment and is dropped before tokenising.
        int commentStart = line.IndexOf(';');
        if (commentStart >= 0)
        {
            line = line.Remove(commentStart);
        }
        // 61 is '=' and 44 below is ','. The line Channel3 = 2, 0x2000, 1, U16, Coil temp ; note
        // gives itemNo 3, node 2, index 8192, subindex 1, type 1 and name Coil temp.
        bool nextToken = GetNextToken(ref line, 61, ref token);
        if (nextToken)
        {
            string key = token.ToUpper();
            // The key is upper-cased, so any case of channel matches; the digits after the word
            // become itemNo, text before it is ignored, and a key without it drops the line.
            int channelAt = key.IndexOf("CHANNEL");
            if (channelAt >= 0)
            {
                item.itemNo = Convert.ToInt32(key.Substring(channelAt + 7));
                nextToken = GetNextToken(ref line, 44, ref token);
            }
            else
            {
                nextToken = false;
            }
            if (nextToken)
            {
                item.node = Convert.ToInt32(token);
                nextToken = GetNextToken(ref line, 44, ref token);
                if (nextToken)
                {
                    // Only a lower-case 0x prefix is read as hex; anything else goes through
                    // decimal conversion.
                    if (token.Length >= 2 && token.Substring(0, 2) == "0x")
                    {
                        item.index = Convert.ToInt32(token.Substring(2), 16);
                    }
                    else
                    {
                        item.index = Convert.ToInt32(token);
                    }
                    nextToken = GetNextToken(ref line, 44, ref token);
                    if (nextToken)
                    {
                        if (token.Length >= 2 && token.Substring(0, 2) == "0x")
                        {
                            item.subindex = Convert.ToInt32(token.Substring(2), 16);
                        }
                        else
                        {
                            item.subindex = Convert.ToInt32(token);
                        }
                        // The type must be followed by a comma or the line is dropped; the rest of
                        // the line, trimmed, becomes the name.
                        nextToken = GetNextToken(ref line, 44, ref token);
                        if (nextToken)
                        {
                            token = token.ToUpper();
                            // Codes: U8 0, U16 1, U32 2, S8 3, S16 4, S32 5, FLT 6, STR 8. An
                            // unknown token leaves type at 0, the U8 code, and the line is still
                            // kept.
                            if (token == "U8")
                            {
                                item.type = 0;
                            }
                            else if (token == "U16")
                            {
                                item.type = 1;
                            }
                            else if (token == "U32")
                            {
                                item.type = 2;
                            }
                            else if (token == "S8")
                            {
                                item.type = 3;
                            }
                            else if (token == "S16")
                            {
                                item.type = 4;
                            }
                            else if (token == "S32")
                            {
                                item.type = 5;
                            }
                            else if (token == "FLT")
                            {
                                item.type = 6;
                            }
                            else if (token == "STR")
                            {
                                item.type = 8;
                            }
                            line = line.Trim();
                            item.name = line;
                        }
                    }
                }
            }
        }
        return nextToken;
    }

    private bool GetNextToken(ref string line, sbyte delimiter, ref string token)
    {
        bool result = false;
        // When the delimiter is missing it returns false and token keeps its earlier value; in
        // both cases token and line are trimmed.
        int at = line.IndexOf((char)delimiter);
        if (at >= 0)
        {
            token = line.Substring(0, at);
            line = line.Substring(at + 1);
            result = true;
        }
        token = token.Trim();
        line = line.Trim();
        return result;
    }
}
