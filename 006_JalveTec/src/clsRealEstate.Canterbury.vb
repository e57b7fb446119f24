Partial Public Class clsRealEstate
    ''' <summary>
    ''' Builds the Canterbury district and suburb pickers as one HTML string. The string holds an
    ''' inline script with the suburb table and the DistrictBox handler, then the district list box,
    ''' then the suburb list box. The result must sit inside a form named by frmName, because the
    ''' district list's change handler reaches the suburb list as frmName.City. frmName is written
    ''' into that handler exactly as given, so browser script must be able to resolve it to the
    ''' form.
    ''' </summary>
    Function USR_Search_All_Canterbury(ByVal frmName As String, Optional ByVal doLabel As Boolean = False) As String
        ' str gathers the whole result in call order. Each Send below adds the next piece, and
        ' nothing leaves this function until the closing Return reads str.HTMLsource. The sequence
        ' of Send calls is therefore the layout of the output: the script first, then the district
        ' heading and list, then the suburb heading and list. Moving a Send moves that piece
        ' within the produced markup.
        Dim str As New StringBlock

        ' Everything declared in this script block becomes a page-level global: arrNZItems,
        ' arrNZGrp and DistrictBox. Calling this function twice for one page emits the block
        ' twice, and the later declarations replace the earlier ones.
        str.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' arrNZItems and arrNZGrp are parallel arrays. The suburb at index n belongs to the
        ' district at the same index n in arrNZGrp. Each suburb and its district must use the same
        ' index. Reusing an index overwrites the earlier entry, and mismatched indexes list a
        ' suburb under the wrong district.
        str.Send("var arrNZItems = new Array() ;")
        ' Both arrays start empty and grow as the table below assigns indexes. A JavaScript
        ' array's length is one more than its highest assigned index, so once index 272 is set,
        ' arrNZItems.length is 273 and DistrictBox loops x from 0 to 272. A skipped index would
        ' leave a hole whose arrNZGrp entry is undefined. Undefined never equals a district
        ' option's value, so a hole adds no option to any list.
        str.Send("var arrNZGrp = new Array() ;")

        ' Entries are grouped by district only to set display order within a district. DistrictBox
        ' scans the whole table, so a suburb appended at the end still appears under its district,
        ' after the others. Current ranges: Ashburton 0 to 13 (14 suburbs), Banks Peninsula 14 to
        ' 33 (20), Christchurch City 34 to 146 (113), Hurunui 147 to 168 (22), Mackenzie 169 to
        ' 174 (6), Selwyn 175 to 199 (25), Timaru 200 to 231 (32), Waimakariri 232 to 264 (33),
        ' Waimate 265 to 272 (8); 273 entries in all.
        str.Send("arrNZItems[0] = ""Allenton"";")
        ' Group text must equal the value attribute of a district option exactly, case and spacing
        ' included. DistrictBox compares them as plain strings, so any difference silently leaves
        ' the suburb out of every district.
        str.Send("arrNZGrp[0] = ""Ashburton District"";")

        ' Within one district, DistrictBox emits matches in ascending index order. After Ashburton
        ' District is chosen, the list reads All SubDistricts, Allenton (index 0), Ashburton
        ' (index 1), Chertsey (index 2) and onward. Reordering suburbs inside a district means
        ' moving them to new indexes, with each name kept beside its group at the same number.
        str.Send("arrNZItems[1] = ""Ashburton"";")
        str.Send("arrNZGrp[1] = ""Ashburton District"";")

        str.Send("arrNZItems[2] = ""Chertsey"";")
        str.Send("arrNZGrp[2] = ""Ashburton District"";")

        str.Send("arrNZItems[3] = ""Fairton"";")
        str.Send("arrNZGrp[3] = ""Ashburton District"";")

        str.Send("arrNZItems[4] = ""Hampstead"";")
        str.Send("arrNZGrp[4] = ""Ashburton District"";")

        str.Send("arrNZItems[5] = ""Hinds"";")
        str.Send("arrNZGrp[5] = ""Ashburton District"";")

        str.Send("arrNZItems[6] = ""Lake Coleridge"";")
        str.Send("arrNZGrp[6] = ""Ashburton District"";")

        str.Send("arrNZItems[7] = ""Lake Hood"";")
        str.Send("arrNZGrp[7] = ""Ashburton District"";")

        ' A suffixed name like this is one whole suburb string. The suffix is part of the text
        ' shown to the user and of the value in the initial suburb list.
        str.Send("arrNZItems[8] = ""Mayfield - Ashburton District"";")
        str.Send("arrNZGrp[8] = ""Ashburton District"";")

        str.Send("arrNZItems[9] = ""Methven"";")
        str.Send("arrNZGrp[9] = ""Ashburton District"";")

        str.Send("arrNZItems[10] = ""Mt Somers"";")
        str.Send("arrNZGrp[10] = ""Ashburton District"";")

        str.Send("arrNZItems[11] = ""Netherby"";")
        str.Send("arrNZGrp[11] = ""Ashburton District"";")

        str.Send("arrNZItems[12] = ""Rakaia"";")
        str.Send("arrNZGrp[12] = ""Ashburton District"";")

        str.Send("arrNZItems[13] = ""Tinwald"";")
        ' Tinwald at index 13 closes the Ashburton block. Choosing Ashburton District therefore
        ' fills the suburb list with 15 options: All SubDistricts plus the 14 suburbs at indexes 0
        ' through 13.
        str.Send("arrNZGrp[13] = ""Ashburton District"";")

        ' A new district begins simply where the group text changes; no separate marker or count
        ' is kept anywhere. Banks Peninsula starts at 14, one past Ashburton's last index, so the
        ' two blocks share no index and no entry overwrites another.
        str.Send("arrNZItems[14] = ""Akaroa"";")
        str.Send("arrNZGrp[14] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[15] = ""Birdlings Flat"";")
        str.Send("arrNZGrp[15] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[16] = ""Cass Bay"";")
        str.Send("arrNZGrp[16] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[17] = ""Charteris Bay"";")
        str.Send("arrNZGrp[17] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[18] = ""Church Bay"";")
        str.Send("arrNZGrp[18] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[19] = ""Corsair Bay"";")
        str.Send("arrNZGrp[19] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[20] = ""Diamond Harbour"";")
        str.Send("arrNZGrp[20] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[21] = ""Duvauchelle"";")
        str.Send("arrNZGrp[21] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[22] = ""Governors Bay"";")
        str.Send("arrNZGrp[22] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[23] = ""Little River"";")
        str.Send("arrNZGrp[23] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[24] = ""Lyttelton"";")
        str.Send("arrNZGrp[24] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[25] = ""Lyttelton Harbour"";")
        str.Send("arrNZGrp[25] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[26] = ""Motukarara"";")
        str.Send("arrNZGrp[26] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[27] = ""Okains Bay"";")
        str.Send("arrNZGrp[27] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[28] = ""Pigeon Bay"";")
        str.Send("arrNZGrp[28] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[29] = ""Port Levy"";")
        str.Send("arrNZGrp[29] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[30] = ""Purau"";")
        str.Send("arrNZGrp[30] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[31] = ""Robinson Bay"";")
        str.Send("arrNZGrp[31] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[32] = ""Takamatua"";")
        str.Send("arrNZGrp[32] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[33] = ""Wainui"";")
        ' Wainui at 33 is the last Banks Peninsula entry. 33 minus 14 plus 1 gives its 20 suburbs,
        ' so choosing this district leaves 21 options in the City list.
        str.Send("arrNZGrp[33] = ""Banks Peninsula District"";")

        str.Send("arrNZItems[34] = ""Addington"";")
        ' This group text has no District suffix, unlike the other groups. Matching still works
        ' because it is character for character the same as the option value Christchurch City in
        ' the district list. Changing the text on only one side would drop all 113 city suburbs
        ' from every district.
        str.Send("arrNZGrp[34] = ""Christchurch City"";")

        str.Send("arrNZItems[35] = ""Aranui"";")
        str.Send("arrNZGrp[35] = ""Christchurch City"";")

        str.Send("arrNZItems[36] = ""Avoca Valley"";")
        str.Send("arrNZGrp[36] = ""Christchurch City"";")

        str.Send("arrNZItems[37] = ""Avon Loop"";")
        str.Send("arrNZGrp[37] = ""Christchurch City"";")

        str.Send("arrNZItems[38] = ""Avondale"";")
        str.Send("arrNZGrp[38] = ""Christchurch City"";")

        str.Send("arrNZItems[39] = ""Avonside"";")
        str.Send("arrNZGrp[39] = ""Christchurch City"";")

        str.Send("arrNZItems[40] = ""Balmoral Hill"";")
        str.Send("arrNZGrp[40] = ""Christchurch City"";")

        str.Send("arrNZItems[41] = ""Barrington"";")
        str.Send("arrNZGrp[41] = ""Christchurch City"";")

        str.Send("arrNZItems[42] = ""Beckenham"";")
        str.Send("arrNZGrp[42] = ""Christchurch City"";")

        str.Send("arrNZItems[43] = ""Belfast"";")
        str.Send("arrNZGrp[43] = ""Christchurch City"";")

        str.Send("arrNZItems[44] = ""Bexley"";")
        str.Send("arrNZGrp[44] = ""Christchurch City"";")

        str.Send("arrNZItems[45] = ""Bishopdale"";")
        str.Send("arrNZGrp[45] = ""Christchurch City"";")

        str.Send("arrNZItems[46] = ""Bowenvale Valley"";")
        str.Send("arrNZGrp[46] = ""Christchurch City"";")

        str.Send("arrNZItems[47] = ""Bromley"";")
        str.Send("arrNZGrp[47] = ""Christchurch City"";")

        str.Send("arrNZItems[48] = ""Brooklands"";")
        str.Send("arrNZGrp[48] = ""Christchurch City"";")

        str.Send("arrNZItems[49] = ""Broomfield"";")
        str.Send("arrNZGrp[49] = ""Christchurch City"";")

        str.Send("arrNZItems[50] = ""Bryndwr"";")
        str.Send("arrNZGrp[50] = ""Christchurch City"";")

        str.Send("arrNZItems[51] = ""Burnside"";")
        str.Send("arrNZGrp[51] = ""Christchurch City"";")

        str.Send("arrNZItems[52] = ""Burwookd"";")
        str.Send("arrNZGrp[52] = ""Christchurch City"";")

        str.Send("arrNZItems[53] = ""Cannon Hill"";")
        str.Send("arrNZGrp[53] = ""Christchurch City"";")

        str.Send("arrNZItems[54] = ""Casebrook"";")
        str.Send("arrNZGrp[54] = ""Christchurch City"";")

        str.Send("arrNZItems[55] = ""Cashmere"";")
        str.Send("arrNZGrp[55] = ""Christchurch City"";")

        str.Send("arrNZItems[56] = ""Cashmere Hills"";")
        str.Send("arrNZGrp[56] = ""Christchurch City"";")

        str.Send("arrNZItems[57] = ""Charleston"";")
        str.Send("arrNZGrp[57] = ""Christchurch City"";")

        str.Send("arrNZItems[58] = ""Christchurch Airport"";")
        str.Send("arrNZGrp[58] = ""Christchurch City"";")

        str.Send("arrNZItems[59] = ""Christchurch Central"";")
        str.Send("arrNZGrp[59] = ""Christchurch City"";")

        str.Send("arrNZItems[60] = ""Clifton"";")
        str.Send("arrNZGrp[60] = ""Christchurch City"";")

        str.Send("arrNZItems[61] = ""Clifton Hill"";")
        str.Send("arrNZGrp[61] = ""Christchurch City"";")

        str.Send("arrNZItems[62] = ""Coutts Island"";")
        str.Send("arrNZGrp[62] = ""Christchurch City"";")

        ' DistrictBox compares only group text, never suburb text, so the letter case of a suburb
        ' string does not affect which district lists it. The string is shown and posted exactly
        ' as written here, and the initial City list uses the same spelling.
        str.Send("arrNZItems[63] = ""CRACROFT"";")
        str.Send("arrNZGrp[63] = ""Christchurch City"";")

        str.Send("arrNZItems[64] = ""Dallington"";")
        str.Send("arrNZGrp[64] = ""Christchurch City"";")

        str.Send("arrNZItems[65] = ""Edgeware"";")
        str.Send("arrNZGrp[65] = ""Christchurch City"";")

        str.Send("arrNZItems[66] = ""Fendalton"";")
        str.Send("arrNZGrp[66] = ""Christchurch City"";")

        str.Send("arrNZItems[67] = ""Ferrymead"";")
        str.Send("arrNZGrp[67] = ""Christchurch City"";")

        str.Send("arrNZItems[68] = ""Halswell"";")
        str.Send("arrNZGrp[68] = ""Christchurch City"";")

        str.Send("arrNZItems[69] = ""Harewood"";")
        str.Send("arrNZGrp[69] = ""Christchurch City"";")

        str.Send("arrNZItems[70] = ""Healthcote"";")
        str.Send("arrNZGrp[70] = ""Christchurch City"";")

        str.Send("arrNZItems[71] = ""Hei Hei"";")
        str.Send("arrNZGrp[71] = ""Christchurch City"";")

        str.Send("arrNZItems[72] = ""Hillmorton"";")
        str.Send("arrNZGrp[72] = ""Christchurch City"";")

        str.Send("arrNZItems[73] = ""Hillsborough"";")
        str.Send("arrNZGrp[73] = ""Christchurch City"";")

        str.Send("arrNZItems[74] = ""Hoon Hay"";")
        str.Send("arrNZGrp[74] = ""Christchurch City"";")

        str.Send("arrNZItems[75] = ""Haratane"";")
        str.Send("arrNZGrp[75] = ""Christchurch City"";")

        str.Send("arrNZItems[76] = ""Hornby"";")
        str.Send("arrNZGrp[76] = ""Christchurch City"";")

        str.Send("arrNZItems[77] = ""Hyde Park"";")
        str.Send("arrNZGrp[77] = ""Christchurch City"";")

        str.Send("arrNZItems[78] = ""Ilam"";")
        str.Send("arrNZGrp[78] = ""Christchurch City"";")

        str.Send("arrNZItems[79] = ""Islington"";")
        str.Send("arrNZGrp[79] = ""Christchurch City"";")

        str.Send("arrNZItems[80] = ""Kainga"";")
        str.Send("arrNZGrp[80] = ""Christchurch City"";")

        str.Send("arrNZItems[81] = ""Kennedys Bush"";")
        str.Send("arrNZGrp[81] = ""Christchurch City"";")

        str.Send("arrNZItems[82] = ""Ladbrooks"";")
        str.Send("arrNZGrp[82] = ""Christchurch City"";")

        str.Send("arrNZItems[83] = ""Linwood"";")
        str.Send("arrNZGrp[83] = ""Christchurch City"";")

        str.Send("arrNZItems[84] = ""Linwood North"";")
        str.Send("arrNZGrp[84] = ""Christchurch City"";")

        str.Send("arrNZItems[85] = ""Mairehau"";")
        str.Send("arrNZGrp[85] = ""Christchurch City"";")

        str.Send("arrNZItems[86] = ""Marshland"";")
        str.Send("arrNZGrp[86] = ""Christchurch City"";")

        str.Send("arrNZItems[87] = ""Mccormacks Bay"";")
        str.Send("arrNZGrp[87] = ""Christchurch City"";")

        ' The suffix inside this suburb string is plain display text. Only arrNZGrp[88] on the
        ' next line decides which district lists Merivale; DistrictBox never reads the words after
        ' the dash.
        str.Send("arrNZItems[88] = ""Merivale - Christchurch City"";")
        str.Send("arrNZGrp[88] = ""Christchurch City"";")

        str.Send("arrNZItems[89] = ""Middleton"";")
        str.Send("arrNZGrp[89] = ""Christchurch City"";")

        str.Send("arrNZItems[90] = ""Moncks Bay"";")
        str.Send("arrNZGrp[90] = ""Christchurch City"";")

        str.Send("arrNZItems[91] = ""Moncks Spur"";")
        str.Send("arrNZGrp[91] = ""Christchurch City"";")

        str.Send("arrNZItems[92] = ""Mt Pleasant"";")
        str.Send("arrNZGrp[92] = ""Christchurch City"";")

        str.Send("arrNZItems[93] = ""Murray Aynsley"";")
        str.Send("arrNZGrp[93] = ""Christchurch City"";")

        str.Send("arrNZItems[94] = ""New Brighton"";")
        str.Send("arrNZGrp[94] = ""Christchurch City"";")

        str.Send("arrNZItems[95] = ""New Brighton North"";")
        str.Send("arrNZGrp[95] = ""Christchurch City"";")

        str.Send("arrNZItems[96] = ""New Brighton South"";")
        str.Send("arrNZGrp[96] = ""Christchurch City"";")

        str.Send("arrNZItems[97] = ""North Beach"";")
        str.Send("arrNZGrp[97] = ""Christchurch City"";")

        str.Send("arrNZItems[98] = ""Northcote"";")
        str.Send("arrNZGrp[98] = ""Christchurch City"";")

        str.Send("arrNZItems[99] = ""Northshore"";")
        str.Send("arrNZGrp[99] = ""Christchurch City"";")

        str.Send("arrNZItems[100] = ""Northwood"";")
        str.Send("arrNZGrp[100] = ""Christchurch City"";")

        str.Send("arrNZItems[101] = ""Oacklands"";")
        str.Send("arrNZGrp[101] = ""Christchurch City"";")

        str.Send("arrNZItems[102] = ""Opawa"";")
        str.Send("arrNZGrp[102] = ""Christchurch City"";")

        str.Send("arrNZItems[103] = ""Ouruhia"";")
        str.Send("arrNZGrp[103] = ""Christchurch City"";")

        str.Send("arrNZItems[104] = ""Papanui"";")
        str.Send("arrNZGrp[104] = ""Christchurch City"";")

        str.Send("arrNZItems[105] = ""Paparua"";")
        str.Send("arrNZGrp[105] = ""Christchurch City"";")

        str.Send("arrNZItems[106] = ""Parklands"";")
        str.Send("arrNZGrp[106] = ""Christchurch City"";")

        str.Send("arrNZItems[107] = ""Phillipstown"";")
        str.Send("arrNZGrp[107] = ""Christchurch City"";")

        str.Send("arrNZItems[108] = ""Queenspark"";")
        str.Send("arrNZGrp[108] = ""Christchurch City"";")

        str.Send("arrNZItems[109] = ""Redcliffs"";")
        str.Send("arrNZGrp[109] = ""Christchurch City"";")

        str.Send("arrNZItems[110] = ""Redwood"";")
        str.Send("arrNZGrp[110] = ""Christchurch City"";")

        str.Send("arrNZItems[111] = ""Riccarton"";")
        str.Send("arrNZGrp[111] = ""Christchurch City"";")

        str.Send("arrNZItems[112] = ""Riccarton Park"";")
        str.Send("arrNZGrp[112] = ""Christchurch City"";")

        str.Send("arrNZItems[113] = ""Richmond"";")
        str.Send("arrNZGrp[113] = ""Christchurch City"";")

        str.Send("arrNZItems[114] = ""Richmond Hill"";")
        str.Send("arrNZGrp[114] = ""Christchurch City"";")

        str.Send("arrNZItems[115] = ""Roimata"";")
        str.Send("arrNZGrp[115] = ""Christchurch City"";")

        str.Send("arrNZItems[116] = ""Russley"";")
        str.Send("arrNZGrp[116] = ""Christchurch City"";")

        str.Send("arrNZItems[117] = ""Scarborough"";")
        str.Send("arrNZGrp[117] = ""Christchurch City"";")

        str.Send("arrNZItems[118] = ""Shirley"";")
        str.Send("arrNZGrp[118] = ""Christchurch City"";")

        str.Send("arrNZItems[119] = ""Sockburn"";")
        str.Send("arrNZGrp[119] = ""Christchurch City"";")

        str.Send("arrNZItems[120] = ""Somerfield"";")
        str.Send("arrNZGrp[120] = ""Christchurch City"";")

        str.Send("arrNZItems[121] = ""South Brighton"";")
        str.Send("arrNZGrp[121] = ""Christchurch City"";")

        str.Send("arrNZItems[122] = ""SouthShore"";")
        str.Send("arrNZGrp[122] = ""Christchurch City"";")

        str.Send("arrNZItems[123] = ""Spencerville"";")
        str.Send("arrNZGrp[123] = ""Christchurch City"";")

        str.Send("arrNZItems[124] = ""Spreydon"";")
        str.Send("arrNZGrp[124] = ""Christchurch City"";")

        str.Send("arrNZItems[125] = ""St Albans"";")
        str.Send("arrNZGrp[125] = ""Christchurch City"";")

        str.Send("arrNZItems[126] = ""St Andrews Hill"";")
        str.Send("arrNZGrp[126] = ""Christchurch City"";")

        str.Send("arrNZItems[127] = ""St Martins"";")
        str.Send("arrNZGrp[127] = ""Christchurch City"";")

        str.Send("arrNZItems[128] = ""Stewarts Gully"";")
        str.Send("arrNZGrp[128] = ""Christchurch City"";")

        str.Send("arrNZItems[129] = ""Strowan"";")
        str.Send("arrNZGrp[129] = ""Christchurch City"";")

        str.Send("arrNZItems[130] = ""Styx"";")
        str.Send("arrNZGrp[130] = ""Christchurch City"";")

        str.Send("arrNZItems[131] = ""Sumner"";")
        str.Send("arrNZGrp[131] = ""Christchurch City"";")

        str.Send("arrNZItems[132] = ""Sydenham"";")
        str.Send("arrNZGrp[132] = ""Christchurch City"";")

        str.Send("arrNZItems[133] = ""Templeton"";")
        str.Send("arrNZGrp[133] = ""Christchurch City"";")

        str.Send("arrNZItems[134] = ""Tumara Park"";")
        str.Send("arrNZGrp[134] = ""Christchurch City"";")

        str.Send("arrNZItems[135] = ""Upper Riccarton"";")
        str.Send("arrNZGrp[135] = ""Christchurch City"";")

        str.Send("arrNZItems[136] = ""Wainoni"";")
        str.Send("arrNZGrp[136] = ""Christchurch City"";")

        str.Send("arrNZItems[137] = ""Waitikiri"";")
        str.Send("arrNZGrp[137] = ""Christchurch City"";")

        str.Send("arrNZItems[138] = ""Waltham"";")
        str.Send("arrNZGrp[138] = ""Christchurch City"";")

        str.Send("arrNZItems[139] = ""Westburn"";")
        str.Send("arrNZGrp[139] = ""Christchurch City"";")

        str.Send("arrNZItems[140] = ""Westhaven"";")
        str.Send("arrNZGrp[140] = ""Christchurch City"";")

        str.Send("arrNZItems[141] = ""Westlake"";")
        str.Send("arrNZGrp[141] = ""Christchurch City"";")

        str.Send("arrNZItems[142] = ""Westmorland"";")
        str.Send("arrNZGrp[142] = ""Christchurch City"";")

        str.Send("arrNZItems[143] = ""Wigram"";")
        str.Send("arrNZGrp[143] = ""Christchurch City"";")

        str.Send("arrNZItems[144] = ""Windsor"";")
        str.Send("arrNZGrp[144] = ""Christchurch City"";")

        str.Send("arrNZItems[145] = ""Wooston"";")
        str.Send("arrNZGrp[145] = ""Christchurch City"";")

        str.Send("arrNZItems[146] = ""Yaldhurst"";")
        ' Yaldhurst at 146 ends the Christchurch City block, the largest one. Choosing
        ' Christchurch City runs the same 273 comparisons as any other district but adds 113
        ' suburbs, so the City list ends with 114 options.
        str.Send("arrNZGrp[146] = ""Christchurch City"";")

        ' Hurunui starts at 147, which is 34 plus the 113 city entries. A suburb inserted in index
        ' order into any earlier block would push every later index up by one. Each later suburb
        ' line and group line would then need the same new number.
        str.Send("arrNZItems[147] = ""Amberley"";")
        str.Send("arrNZGrp[147] = ""Hurunui District"";")

        str.Send("arrNZItems[148] = ""Amberley Beach"";")
        str.Send("arrNZGrp[148] = ""Hurunui District"";")

        str.Send("arrNZItems[149] = ""Balcairn"";")
        str.Send("arrNZGrp[149] = ""Hurunui District"";")

        str.Send("arrNZItems[150] = ""Cheviot"";")
        str.Send("arrNZGrp[150] = ""Hurunui District"";")

        str.Send("arrNZItems[151] = ""Culverden"";")
        str.Send("arrNZGrp[151] = ""Hurunui District"";")

        str.Send("arrNZItems[152] = ""Gore Bay"";")
        str.Send("arrNZGrp[152] = ""Hurunui District"";")

        str.Send("arrNZItems[153] = ""Greta Valley"";")
        str.Send("arrNZGrp[153] = ""Hurunui District"";")

        str.Send("arrNZItems[154] = ""Hanmer Springs"";")
        str.Send("arrNZGrp[154] = ""Hurunui District"";")

        str.Send("arrNZItems[155] = ""Hawarden"";")
        str.Send("arrNZGrp[155] = ""Hurunui District"";")

        str.Send("arrNZItems[156] = ""Hundalee"";")
        str.Send("arrNZGrp[156] = ""Hurunui District"";")

        ' This suburb string shares a word with its group text, but DistrictBox only tests
        ' arrNZGrp against the chosen district value and copies arrNZItems as-is. The suburb
        ' Hurunui appears under Hurunui District only because of the group on the next line.
        str.Send("arrNZItems[157] = ""Hurunui"";")
        str.Send("arrNZGrp[157] = ""Hurunui District"";")

        str.Send("arrNZItems[158] = ""Leithfield"";")
        str.Send("arrNZGrp[158] = ""Hurunui District"";")

        str.Send("arrNZItems[159] = ""Leithfield Beach"";")
        str.Send("arrNZGrp[159] = ""Hurunui District"";")

        str.Send("arrNZItems[160] = ""Lewis Pass"";")
        str.Send("arrNZGrp[160] = ""Hurunui District"";")

        str.Send("arrNZItems[161] = ""Motunau"";")
        str.Send("arrNZGrp[161] = ""Hurunui District"";")

        str.Send("arrNZItems[162] = ""Mt Lyford"";")
        str.Send("arrNZGrp[162] = ""Hurunui District"";")

        str.Send("arrNZItems[163] = ""Parnassus"";")
        str.Send("arrNZGrp[163] = ""Hurunui District"";")

        str.Send("arrNZItems[164] = ""Rotherham"";")
        str.Send("arrNZGrp[164] = ""Hurunui District"";")

        str.Send("arrNZItems[165] = ""Scargill"";")
        str.Send("arrNZGrp[165] = ""Hurunui District"";")

        str.Send("arrNZItems[166] = ""Waiau"";")
        str.Send("arrNZGrp[166] = ""Hurunui District"";")

        str.Send("arrNZItems[167] = ""Waikari"";")
        str.Send("arrNZGrp[167] = ""Hurunui District"";")

        str.Send("arrNZItems[168] = ""Waipara"";")
        str.Send("arrNZGrp[168] = ""Hurunui District"";")

        ' Mackenzie begins at 169, directly after Hurunui's last index 168. Its six entries run to
        ' 174; this is the block traced in the DistrictBox example further down.
        str.Send("arrNZItems[169] = ""Albury"";")
        str.Send("arrNZGrp[169] = ""Mackenzie District"";")

        str.Send("arrNZItems[170] = ""Cave"";")
        str.Send("arrNZGrp[170] = ""Mackenzie District"";")

        str.Send("arrNZItems[171] = ""Fairlie"";")
        str.Send("arrNZGrp[171] = ""Mackenzie District"";")

        str.Send("arrNZItems[172] = ""Lake Tekapo"";")
        str.Send("arrNZGrp[172] = ""Mackenzie District"";")

        ' Mt Cook is at 173, the fifth of the six Mackenzie entries. After Mackenzie District is
        ' chosen it becomes option index 5 in the rebuilt list, between Lake Tekapo and Twizel,
        ' because All SubDistricts takes index 0.
        str.Send("arrNZItems[173] = ""Mt Cook - Mackenzie District"";")
        str.Send("arrNZGrp[173] = ""Mackenzie District"";")

        str.Send("arrNZItems[174] = ""Twizel"";")
        str.Send("arrNZGrp[174] = ""Mackenzie District"";")

        ' Selwyn begins at 175. Choosing Selwyn District gives 26 options in the City list: All
        ' SubDistricts, then Arthurs Pass at 175 through Windwhistle at 199 in index order.
        str.Send("arrNZItems[175] = ""Arthurs Pass"";")
        str.Send("arrNZGrp[175] = ""Selwyn District"";")

        str.Send("arrNZItems[176] = ""Aylesbury"";")
        str.Send("arrNZGrp[176] = ""Selwyn District"";")

        str.Send("arrNZItems[177] = ""Broadfield"";")
        str.Send("arrNZGrp[177] = ""Selwyn District"";")

        str.Send("arrNZItems[178] = ""Burnham"";")
        str.Send("arrNZGrp[178] = ""Selwyn District"";")

        str.Send("arrNZItems[179] = ""Castle Hill"";")
        str.Send("arrNZGrp[179] = ""Selwyn District"";")

        str.Send("arrNZItems[180] = ""Coalgate"";")
        str.Send("arrNZGrp[180] = ""Selwyn District"";")

        str.Send("arrNZItems[181] = ""Darfield"";")
        str.Send("arrNZGrp[181] = ""Selwyn District"";")

        str.Send("arrNZItems[182] = ""Doyleston"";")
        str.Send("arrNZGrp[182] = ""Selwyn District"";")

        str.Send("arrNZItems[183] = ""Dunsandel"";")
        str.Send("arrNZGrp[183] = ""Selwyn District"";")

        str.Send("arrNZItems[184] = ""Glentunnel"";")
        str.Send("arrNZGrp[184] = ""Selwyn District"";")

        str.Send("arrNZItems[185] = ""Greendale"";")
        str.Send("arrNZGrp[185] = ""Selwyn District"";")

        str.Send("arrNZItems[186] = ""Greenpark"";")
        str.Send("arrNZGrp[186] = ""Selwyn District"";")

        str.Send("arrNZItems[187] = ""Hororata"";")
        str.Send("arrNZGrp[187] = ""Selwyn District"";")

        str.Send("arrNZItems[188] = ""Irwell"";")
        str.Send("arrNZGrp[188] = ""Selwyn District"";")

        str.Send("arrNZItems[189] = ""Leeston"";")
        str.Send("arrNZGrp[189] = ""Selwyn District"";")

        str.Send("arrNZItems[190] = ""Lincoln"";")
        str.Send("arrNZGrp[190] = ""Selwyn District"";")

        str.Send("arrNZItems[191] = ""Prebbleton"";")
        str.Send("arrNZGrp[191] = ""Selwyn District"";")

        str.Send("arrNZItems[192] = ""Rolleston"";")
        str.Send("arrNZGrp[192] = ""Selwyn District"";")

        str.Send("arrNZItems[193] = ""Southbridge"";")
        str.Send("arrNZGrp[193] = ""Selwyn District"";")

        ' After a Selwyn choice, this option's value is the whole string, dash and suffix
        ' included, because DistrictBox copies arrNZItems[194] into both value and text. The
        ' initial City list carries the identical string, so the City field holds the same value
        ' before and after a district choice.
        str.Send("arrNZItems[194] = ""Springfield - Selwyn District"";")
        str.Send("arrNZGrp[194] = ""Selwyn District"";")

        str.Send("arrNZItems[195] = ""Springston"";")
        str.Send("arrNZGrp[195] = ""Selwyn District"";")

        str.Send("arrNZItems[196] = ""Tai Tapu"";")
        str.Send("arrNZGrp[196] = ""Selwyn District"";")

        str.Send("arrNZItems[197] = ""Waddington"";")
        str.Send("arrNZGrp[197] = ""Selwyn District"";")

        str.Send("arrNZItems[198] = ""West Melton"";")
        str.Send("arrNZGrp[198] = ""Selwyn District"";")

        str.Send("arrNZItems[199] = ""Windwhistle"";")
        str.Send("arrNZGrp[199] = ""Selwyn District"";")

        ' Timaru begins at 200 and runs to 231. DistrictBox still scans all 273 entries for it,
        ' since the loop has no notion of where a block starts or ends.
        str.Send("arrNZItems[200] = ""Ashbury"";")
        str.Send("arrNZGrp[200] = ""Timaru District"";")

        str.Send("arrNZItems[201] = ""Beaconfield"";")
        str.Send("arrNZGrp[201] = ""Timaru District"";")

        str.Send("arrNZItems[202] = ""Clandeboye"";")
        str.Send("arrNZGrp[202] = ""Timaru District"";")

        str.Send("arrNZItems[203] = ""Claremont"";")
        str.Send("arrNZGrp[203] = ""Timaru District"";")

        str.Send("arrNZItems[204] = ""Faireview"";")
        str.Send("arrNZGrp[204] = ""Timaru District"";")

        str.Send("arrNZItems[205] = ""Geraldine"";")
        str.Send("arrNZGrp[205] = ""Timaru District"";")

        str.Send("arrNZItems[206] = ""Gleniti"";")
        str.Send("arrNZGrp[206] = ""Timaru District"";")

        str.Send("arrNZItems[207] = ""Hadlow"";")
        str.Send("arrNZGrp[207] = ""Timaru District"";")

        str.Send("arrNZItems[208] = ""Highfield"";")
        str.Send("arrNZGrp[208] = ""Timaru District"";")

        str.Send("arrNZItems[209] = ""Kensington - Timaru District"";")
        str.Send("arrNZGrp[209] = ""Timaru District"";")

        str.Send("arrNZItems[210] = ""Levels"";")
        str.Send("arrNZGrp[210] = ""Timaru District"";")

        str.Send("arrNZItems[211] = ""Maori Hill"";")
        str.Send("arrNZGrp[211] = ""Timaru District"";")

        str.Send("arrNZItems[212] = ""Marchwiel"";")
        str.Send("arrNZGrp[212] = ""Timaru District"";")

        str.Send("arrNZItems[213] = ""Mountainview"";")
        str.Send("arrNZGrp[213] = ""Timaru District"";")

        ' Only the group text on the next line places this suburb under Timaru District. The
        ' suffix after the dash is not a group and takes no part in matching; it is shown and
        ' posted as part of the suburb name.
        str.Send("arrNZItems[214] = ""Normanby - South Canterbury"";")
        str.Send("arrNZGrp[214] = ""Timaru District"";")

        str.Send("arrNZItems[215] = ""Oceanview"";")
        str.Send("arrNZGrp[215] = ""Timaru District"";")

        str.Send("arrNZItems[216] = ""Orari"";")
        str.Send("arrNZGrp[216] = ""Timaru District"";")

        str.Send("arrNZItems[217] = ""Orari Bridge"";")
        str.Send("arrNZGrp[217] = ""Timaru District"";")

        str.Send("arrNZItems[218] = ""Pareora"";")
        str.Send("arrNZGrp[218] = ""Timaru District"";")

        str.Send("arrNZItems[219] = ""Parkside"";")
        str.Send("arrNZGrp[219] = ""Timaru District"";")

        str.Send("arrNZItems[220] = ""Pleasant Point"";")
        str.Send("arrNZGrp[220] = ""Timaru District"";")

        str.Send("arrNZItems[221] = ""Redruth"";")
        str.Send("arrNZGrp[221] = ""Timaru District"";")

        str.Send("arrNZItems[222] = ""Seaview - Timaru District"";")
        str.Send("arrNZGrp[222] = ""Timaru District"";")

        str.Send("arrNZItems[223] = ""Smithfield"";")
        str.Send("arrNZGrp[223] = ""Timaru District"";")

        str.Send("arrNZItems[224] = ""Te Moana"";")
        str.Send("arrNZGrp[224] = ""Timaru District"";")

        str.Send("arrNZItems[225] = ""Temuka"";")
        str.Send("arrNZGrp[225] = ""Timaru District"";")

        str.Send("arrNZItems[226] = ""Timaru Central"";")
        str.Send("arrNZGrp[226] = ""Timaru District"";")

        str.Send("arrNZItems[227] = ""Waimataitai"";")
        str.Send("arrNZGrp[227] = ""Timaru District"";")

        str.Send("arrNZItems[228] = ""Washdyke"";")
        str.Send("arrNZGrp[228] = ""Timaru District"";")

        str.Send("arrNZItems[229] = ""Watlington"";")
        str.Send("arrNZGrp[229] = ""Timaru District"";")

        str.Send("arrNZItems[230] = ""WestEnd"";")
        str.Send("arrNZGrp[230] = ""Timaru District"";")

        str.Send("arrNZItems[231] = ""Winchester"";")
        str.Send("arrNZGrp[231] = ""Timaru District"";")

        ' Waimakariri begins at 232, right after Timaru's last index 231, and holds 33 entries
        ' through 264.
        str.Send("arrNZItems[232] = ""Ashley"";")
        str.Send("arrNZGrp[232] = ""Waimakariri District"";")

        str.Send("arrNZItems[233] = ""Ashley Gorge"";")
        str.Send("arrNZGrp[233] = ""Waimakariri District"";")

        str.Send("arrNZItems[234] = ""Clarkville"";")
        str.Send("arrNZGrp[234] = ""Waimakariri District"";")

        str.Send("arrNZItems[235] = ""Cust"";")
        str.Send("arrNZGrp[235] = ""Waimakariri District"";")

        str.Send("arrNZItems[236] = ""Eyreton"";")
        str.Send("arrNZGrp[236] = ""Waimakariri District"";")

        str.Send("arrNZItems[237] = ""Eyrewell"";")
        str.Send("arrNZGrp[237] = ""Waimakariri District"";")

        str.Send("arrNZItems[238] = ""Fernside"";")
        str.Send("arrNZGrp[238] = ""Waimakariri District"";")

        str.Send("arrNZItems[239] = ""Flaxton"";")
        str.Send("arrNZGrp[239] = ""Waimakariri District"";")

        str.Send("arrNZItems[240] = ""Horrellville"";")
        str.Send("arrNZGrp[240] = ""Waimakariri District"";")

        str.Send("arrNZItems[241] = ""Kaiapoi"";")
        str.Send("arrNZGrp[241] = ""Waimakariri District"";")

        str.Send("arrNZItems[242] = ""Kairaki"";")
        str.Send("arrNZGrp[242] = ""Waimakariri District"";")

        str.Send("arrNZItems[243] = ""Loburn"";")
        str.Send("arrNZGrp[243] = ""Waimakariri District"";")

        str.Send("arrNZItems[244] = ""Loburn North"";")
        str.Send("arrNZGrp[244] = ""Waimakariri District"";")

        str.Send("arrNZItems[245] = ""Mandeville"";")
        str.Send("arrNZGrp[245] = ""Waimakariri District"";")

        str.Send("arrNZItems[246] = ""Ohoka"";")
        str.Send("arrNZGrp[246] = ""Waimakariri District"";")

        str.Send("arrNZItems[247] = ""Okuku"";")
        str.Send("arrNZGrp[247] = ""Waimakariri District"";")

        str.Send("arrNZItems[248] = ""Oxford"";")
        str.Send("arrNZGrp[248] = ""Waimakariri District"";")

        str.Send("arrNZItems[249] = ""Pegasus"";")
        str.Send("arrNZGrp[249] = ""Waimakariri District"";")

        str.Send("arrNZItems[250] = ""Pines Beach"";")
        str.Send("arrNZGrp[250] = ""Waimakariri District"";")

        str.Send("arrNZItems[251] = ""Rangiora"";")
        str.Send("arrNZGrp[251] = ""Waimakariri District"";")

        str.Send("arrNZItems[252] = ""Sefton"";")
        str.Send("arrNZGrp[252] = ""Waimakariri District"";")

        str.Send("arrNZItems[253] = ""Sheffield"";")
        str.Send("arrNZGrp[253] = ""Waimakariri District"";")

        str.Send("arrNZItems[254] = ""Southbrook"";")
        str.Send("arrNZGrp[254] = ""Waimakariri District"";")

        str.Send("arrNZItems[255] = ""Springbank"";")
        str.Send("arrNZGrp[255] = ""Waimakariri District"";")

        str.Send("arrNZItems[256] = ""Summerhill"";")
        str.Send("arrNZGrp[256] = ""Waimakariri District"";")

        str.Send("arrNZItems[257] = ""Swannanoa"";")
        str.Send("arrNZGrp[257] = ""Waimakariri District"";")

        str.Send("arrNZItems[258] = ""Tuahiwi"";")
        str.Send("arrNZGrp[258] = ""Waimakariri District"";")

        str.Send("arrNZItems[259] = ""Waikuku"";")
        str.Send("arrNZGrp[259] = ""Waimakariri District"";")

        str.Send("arrNZItems[260] = ""Waikuku Beach"";")
        str.Send("arrNZGrp[260] = ""Waimakariri District"";")

        str.Send("arrNZItems[261] = ""West Eyreton"";")
        str.Send("arrNZGrp[261] = ""Waimakariri District"";")

        str.Send("arrNZItems[262] = ""Whitecliffs"";")
        str.Send("arrNZGrp[262] = ""Waimakariri District"";")

        ' The suffix after the dash is display text only and is never compared with anything. This
        ' entry lands in Waimakariri District because arrNZGrp[263] on the next line equals that
        ' option value exactly.
        str.Send("arrNZItems[263] = ""Woodend - Wainmakarri District"";")
        str.Send("arrNZGrp[263] = ""Waimakariri District"";")

        str.Send("arrNZItems[264] = ""Woodend Beach"";")
        str.Send("arrNZGrp[264] = ""Waimakariri District"";")

        ' Waimate is the last block, indexes 265 to 272. Choosing Waimate District fills the City
        ' list with 9 options: All SubDistricts followed by Blue Cliffs through Waimate.
        str.Send("arrNZItems[265] = ""Blue Cliffs"";")
        str.Send("arrNZGrp[265] = ""Waimate District"";")

        str.Send("arrNZItems[266] = ""Glenavy"";")
        str.Send("arrNZGrp[266] = ""Waimate District"";")

        str.Send("arrNZItems[267] = ""Hakataramea Valley"";")
        str.Send("arrNZGrp[267] = ""Waimate District"";")

        str.Send("arrNZItems[268] = ""Makikihi"";")
        str.Send("arrNZGrp[268] = ""Waimate District"";")

        str.Send("arrNZItems[269] = ""Maungati"";")
        str.Send("arrNZGrp[269] = ""Waimate District"";")

        str.Send("arrNZItems[270] = ""St Andrews - Waimate District"";")
        str.Send("arrNZGrp[270] = ""Waimate District"";")

        str.Send("arrNZItems[271] = ""Waihaorunga"";")
        str.Send("arrNZGrp[271] = ""Waimate District"";")

        ' Index 272 is the highest assigned, so the table ends with arrNZItems.length at 273. A
        ' new suburb can go at index 273 with its group at arrNZGrp[273]. DistrictBox will list it
        ' after the earlier suburbs of its district, and the loop bound picks it up without any
        ' other change to the script.
        str.Send("arrNZItems[272] = ""Waimate"";")
        str.Send("arrNZGrp[272] = ""Waimate District"";")

        ' control is the district list and controlToPopulate the suburb list. Every district
        ' change rebuilds the suburb list from scratch: one "All SubDistricts" entry, then that
        ' district's suburbs in table order.
        str.Send("function DistrictBox(control, controlToPopulate)")
        ' DistrictBox is declared at the top level of the script, so the inline onchange handler
        ' on the Country list can call it by name. It reads the two global arrays each time it
        ' runs, so they must still hold the table when the user changes district.
        str.Send("{")

        ' The clearing loop below counts down. Nulling an option removes it and shifts later
        ' options left, and counting down means no option still to be cleared is skipped.
        str.Send("var myEle;")
        ' x is the table index in the matching loop; q, declared in its own loop, is the option
        ' index while clearing. myEle holds whichever option is being built at the moment.
        str.Send("var x;")

        ' Empty the second drop down box of any choices
        str.Send("for (var q=controlToPopulate.options.length;q>=0;q--)")
        ' Each pass sets one slot of the options collection to null, which drops that option from
        ' the select. By the end the list is empty, so the All SubDistricts entry added next
        ' becomes option index 0.
        str.Send("{")
        str.Send("controlToPopulate.options[q]=null;")
        str.Send("}")

        ' "All SubDistricts" is always the first option after a district change. It is added even
        ' when no suburb matches the chosen district, so the list is never left empty.
        str.Send("myEle = document.createElement('option');")
        ' Option values are strings in the DOM, so the number 0 is stored as the text 0. With All
        ' SubDistricts selected, the form posts City as 0; in a rebuilt list every other option's
        ' value is a suburb name.
        str.Send("myEle.value = 0;")
        ' Setting text gives the option its visible label without touching its value, so this
        ' label can change while the posted 0 stays the same.
        str.Send("myEle.text = 'All SubDistricts';")

        ' A single-argument select.add throws in browsers whose add requires a second "before"
        ' argument. appendChild is the fallback and also places the option at the end.
        str.Send("try{")
        ' Called with one argument, add appends the option at the end of the list. Where that call
        ' succeeds, the catch branch does not run.
        str.Send("controlToPopulate.add(myEle);")
        str.Send("} catch(e) {")
        ' appendChild also adds the option as the last child of the select, so both branches leave
        ' the options in the same order.
        str.Send("controlToPopulate.appendChild(myEle);")
        str.Send("}")

        ' The loop bound comes from arrNZItems alone. It covers every district entry only while
        ' each suburb has its group at the same index.
        str.Send("for ( x = 0 ; x < arrNZItems.length  ; x++ )")
        ' On every district change the loop visits each index from 0 to the table length minus
        ' one, whatever district is chosen. With the current table that is 273 tests per change.
        str.Send("{")
        ' control.value is the value attribute of the selected district option, not its visible
        ' text.
        str.Send("if ( arrNZGrp[x] == control.value )")
        ' Only indexes whose group equals the chosen value get an option; all others pass without
        ' effect. The matches are therefore added in the same order as their indexes.
        str.Send("{")

        ' A new element is created for every match. Adding the same element again would move it
        ' rather than add a second option, leaving only one suburb in the list.
        str.Send("myEle = document.createElement('option');")
        ' After a district is chosen, suburb option values are the suburb names from arrNZItems,
        ' as in the initial suburb list. Example: choosing Mackenzie District gives
        ' "All SubDistricts" (value 0), then Albury through Twizel, each valued by its name.
        str.Send("myEle.value = arrNZItems[x];")
        ' The visible label is the table string itself, so a spelling change in the table changes
        ' what the user sees.
        str.Send("myEle.text = arrNZItems[x];")

        str.Send("try{")
        ' This is the same one-argument add used for the All SubDistricts entry, with appendChild
        ' as the fallback. Each matched suburb therefore follows that first entry, in table order.
        str.Send("controlToPopulate.add(myEle);")
        str.Send("} catch(e) {")
        str.Send("controlToPopulate.appendChild(myEle);")
        str.Send("}")

        ' These three closing braces end, in order, the if block, the matching loop and the
        ' DistrictBox function. Their count must match the opening braces sent above. Otherwise
        ' the whole script block fails to parse, and neither the arrays nor DistrictBox exist on
        ' the page.
        str.Send("}")
        str.Send("}")
        str.Send("}")

        ' From here on the output is HTML markup, not script. The script block comes before both
        ' selects, so the browser has already run it, and DistrictBox exists, when the lists are
        ' parsed.
        str.Send("</script>")

        ' doLabel picks the heading source: component.makeLabel when True, component.LangText
        ' followed by a line break when False. Both branches pass the same heading text.
        If doLabel Then
            ' The heading is produced by component.makeLabel from the text Select District and the
            ' arguments shown. The markup it returns is decided inside makeLabel, not here.
            str.Send(component.makeLabel("Select District", False, True, False, False, "", "", ""))
        Else
            ' The break after the LangText result puts the district list on its own line below the
            ' heading.
            str.Send(component.LangText("Select District", True) & "<br/>")
        End If

        ' The select named Country holds the districts. size 5 renders it as a list box showing
        ' five rows rather than a drop-down. onchange passes DistrictBox the form's control named
        ' City, which the second select below supplies. Country and City are also the field names
        ' posted with the form.
        str.Send("<select name=""Country"" style=""width:300px"" size=""5"" onchange=""DistrictBox(this, " & frmName & ".City)"" class=""Dropdown"">")

        ' Each value here is the key DistrictBox matches against arrNZGrp. The visible text can
        ' change without affecting matching; the value cannot. Adding a district needs an option
        ' here and the same group text on its suburbs in the table. No option is preselected, so
        ' the suburb list keeps its full initial contents until the user picks a district.
        str.Send("<option value=""Ashburton District"">Ashburton District</option>")
        ' Options appear in the list in the order sent, here alphabetical. Order has no effect on
        ' matching: picking Banks Peninsula District passes its value to DistrictBox, which
        ' selects indexes 14 through 33 wherever the option sits in the list.
        str.Send("<option value=""Banks Peninsula District"">Banks Peninsula District</option>")
        str.Send("<option value=""Christchurch City"">Christchurch City</option>")
        str.Send("<option value=""Hurunui District"">Hurunui District</option>")
        str.Send("<option value=""Mackenzie District"">Mackenzie District</option>")
        str.Send("<option value=""Selwyn District"">Selwyn District</option>")
        str.Send("<option value=""Timaru District"">Timaru District</option>")
        str.Send("<option value=""Waimakariri District"">Waimakariri District</option>")
        ' This is the last district option. Its value selects the final block of the table,
        ' indexes 265 to 272.
        str.Send("<option value=""Waimate District"">Waimate District</option>")
        ' Closing the district list and breaking the line puts what follows below the list: the
        ' suburb label in label mode, or the extra break in plain-text mode.
        str.Send("</select><br/>")

        ' Only the plain-text branch adds an extra line break before the suburb heading. The
        ' makeLabel branch emits its label straight after the district list's break, so spacing
        ' differs between the two modes.
        If doLabel Then
            ' In label mode the suburb heading comes from the same makeLabel call as the district
            ' heading, with only the text changed.
            str.Send(component.makeLabel("Select Suburb", False, True, False, False, "", "", ""))
        Else
            ' This break, together with the one after the district list, leaves an empty line
            ' between the two lists in plain-text mode.
            str.Send("<br/>")
            ' As with the district heading, a break follows the LangText result so the suburb list
            ' starts on its own line.
            str.Send(component.LangText("Select Suburb", True) & "<br/>")
        End If

        ' The name City must stay as it is, because the district list's handler finds this list
        ' through that name.
        str.Send("<select name=""City"" style=""width:300px"" size=""5"" class=""Dropdown"">")

        ' This list is what the page shows and posts before any district is chosen, and its values
        ' are suburb names. It is written out separately in alphabetical order rather than built
        ' from arrNZItems. A suburb added to the table appears here only if it is also added here.
        ' DistrictBox discards all these options on the first district change.
        str.Send("<option value=""Addington"">Addington</option>")
        ' Options here repeat their visible text as their value, spelled as in arrNZItems. A
        ' suburb picked before any district change therefore posts the same City value as the same
        ' suburb picked from a rebuilt list.
        str.Send("<option value=""Akaroa"">Akaroa</option>")
        str.Send("<option value=""Albury"">Albury</option>")
        str.Send("<option value=""Allenton"">Allenton</option>")
        str.Send("<option value=""Amberley Beach"">Amberley Beach</option>")
        str.Send("<option value=""Amberley"">Amberley</option>")
        str.Send("<option value=""Aranui"">Aranui</option>")
        str.Send("<option value=""Arthurs Pass"">Arthurs Pass</option>")
        str.Send("<option value=""Ashburton"">Ashburton</option>")
        str.Send("<option value=""Ashbury"">Ashbury</option>")
        str.Send("<option value=""Ashley Gorge"">Ashley Gorge</option>")
        str.Send("<option value=""Ashley"">Ashley</option>")
        str.Send("<option value=""Avoca Valley"">Avoca Valley</option>")
        str.Send("<option value=""Avon Loop"">Avon Loop</option>")
        str.Send("<option value=""Avondale"">Avondale</option>")
        str.Send("<option value=""Avonside"">Avonside</option>")
        str.Send("<option value=""Aylesbury"">Aylesbury</option>")
        str.Send("<option value=""Balcairn"">Balcairn</option>")
        str.Send("<option value=""Balmoral Hill"">Balmoral Hill</option>")
        str.Send("<option value=""Barrington"">Barrington</option>")
        str.Send("<option value=""Beaconfield"">Beaconfield</option>")
        str.Send("<option value=""Beckenham"">Beckenham</option>")
        str.Send("<option value=""Belfast"">Belfast</option>")
        str.Send("<option value=""Bexley"">Bexley</option>")
        str.Send("<option value=""Birdlings Flat"">Birdlings Flat</option>")
        str.Send("<option value=""Bishopdale"">Bishopdale</option>")
        str.Send("<option value=""Blue Cliffs"">Blue Cliffs</option>")
        str.Send("<option value=""Bowenvale Valley"">Bowenvale Valley</option>")
        str.Send("<option value=""Broadfield"">Broadfield</option>")
        str.Send("<option value=""Bromley"">Bromley</option>")
        str.Send("<option value=""Brooklands"">Brooklands</option>")
        str.Send("<option value=""Broomfield"">Broomfield</option>")
        str.Send("<option value=""Bryndwr"">Bryndwr</option>")
        str.Send("<option value=""Burnham"">Burnham</option>")
        str.Send("<option value=""Burnside"">Burnside</option>")
        str.Send("<option value=""Burwookd"">Burwookd</option>")
        str.Send("<option value=""Cannon Hill"">Cannon Hill</option>")
        str.Send("<option value=""Casebrook"">Casebrook</option>")
        str.Send("<option value=""Cashmere Hills"">Cashmere Hills</option>")
        str.Send("<option value=""Cashmere"">Cashmere</option>")
        str.Send("<option value=""Cass Bay"">Cass Bay</option>")
        str.Send("<option value=""Castle Hill"">Castle Hill</option>")
        str.Send("<option value=""Cave"">Cave</option>")
        str.Send("<option value=""Charleston"">Charleston</option>")
        str.Send("<option value=""Charteris Bay"">Charteris Bay</option>")
        str.Send("<option value=""Chertsey"">Chertsey</option>")
        str.Send("<option value=""Cheviot"">Cheviot</option>")
        str.Send("<option value=""Christchurch Airport"">Christchurch Airport</option>")
        str.Send("<option value=""Christchurch Central"">Christchurch Central</option>")
        str.Send("<option value=""Church Bay"">Church Bay</option>")
        str.Send("<option value=""Clandeboye"">Clandeboye</option>")
        str.Send("<option value=""Claremont"">Claremont</option>")
        str.Send("<option value=""Clarkville"">Clarkville</option>")
        str.Send("<option value=""Clifton Hill"">Clifton Hill</option>")
        str.Send("<option value=""Clifton"">Clifton</option>")
        str.Send("<option value=""Coalgate"">Coalgate</option>")
        str.Send("<option value=""Corsair Bay"">Corsair Bay</option>")
        str.Send("<option value=""Coutts Island"">Coutts Island</option>")
        str.Send("<option value=""CRACROFT"">CRACROFT</option>")
        str.Send("<option value=""Culverden"">Culverden</option>")
        str.Send("<option value=""Cust"">Cust</option>")
        str.Send("<option value=""Dallington"">Dallington</option>")
        str.Send("<option value=""Darfield"">Darfield</option>")
        str.Send("<option value=""Diamond Harbour"">Diamond Harbour</option>")
        str.Send("<option value=""Doyleston"">Doyleston</option>")
        str.Send("<option value=""Dunsandel"">Dunsandel</option>")
        str.Send("<option value=""Duvauchelle"">Duvauchelle</option>")
        str.Send("<option value=""Edgeware"">Edgeware</option>")
        str.Send("<option value=""Eyreton"">Eyreton</option>")
        str.Send("<option value=""Eyrewell"">Eyrewell</option>")
        str.Send("<option value=""Faireview"">Faireview</option>")
        str.Send("<option value=""Fairlie"">Fairlie</option>")
        str.Send("<option value=""Fairton"">Fairton</option>")
        str.Send("<option value=""Fendalton"">Fendalton</option>")
        str.Send("<option value=""Fernside"">Fernside</option>")
        str.Send("<option value=""Ferrymead"">Ferrymead</option>")
        str.Send("<option value=""Flaxton"">Flaxton</option>")
        str.Send("<option value=""Geraldine"">Geraldine</option>")
        str.Send("<option value=""Glenavy"">Glenavy</option>")
        str.Send("<option value=""Gleniti"">Gleniti</option>")
        str.Send("<option value=""Glentunnel"">Glentunnel</option>")
        str.Send("<option value=""Gore Bay"">Gore Bay</option>")
        str.Send("<option value=""Governors Bay"">Governors Bay</option>")
        str.Send("<option value=""Greendale"">Greendale</option>")
        str.Send("<option value=""Greenpark"">Greenpark</option>")
        str.Send("<option value=""Greta Valley"">Greta Valley</option>")
        str.Send("<option value=""Hadlow"">Hadlow</option>")
        str.Send("<option value=""Hakataramea Valley"">Hakataramea Valley</option>")
        str.Send("<option value=""Halswell"">Halswell</option>")
        str.Send("<option value=""Hampstead"">Hampstead</option>")
        str.Send("<option value=""Hanmer Springs"">Hanmer Springs</option>")
        str.Send("<option value=""Haratane"">Haratane</option>")
        str.Send("<option value=""Harewood"">Harewood</option>")
        str.Send("<option value=""Hawarden"">Hawarden</option>")
        str.Send("<option value=""Healthcote"">Healthcote</option>")
        str.Send("<option value=""Hei Hei"">Hei Hei</option>")
        str.Send("<option value=""Highfield"">Highfield</option>")
        str.Send("<option value=""Hillmorton"">Hillmorton</option>")
        str.Send("<option value=""Hillsborough"">Hillsborough</option>")
        str.Send("<option value=""Hinds"">Hinds</option>")
        str.Send("<option value=""Hoon Hay"">Hoon Hay</option>")
        str.Send("<option value=""Hornby"">Hornby</option>")
        str.Send("<option value=""Hororata"">Hororata</option>")
        str.Send("<option value=""Horrellville"">Horrellville</option>")
        str.Send("<option value=""Hundalee"">Hundalee</option>")
        str.Send("<option value=""Hurunui"">Hurunui</option>")
        str.Send("<option value=""Hyde Park"">Hyde Park</option>")
        str.Send("<option value=""Ilam"">Ilam</option>")
        str.Send("<option value=""Irwell"">Irwell</option>")
        str.Send("<option value=""Islington"">Islington</option>")
        str.Send("<option value=""Kaiapoi"">Kaiapoi</option>")
        str.Send("<option value=""Kainga"">Kainga</option>")
        str.Send("<option value=""Kairaki"">Kairaki</option>")
        str.Send("<option value=""Kennedys Bush"">Kennedys Bush</option>")
        str.Send("<option value=""Kensington - Timaru District"">Kensington - Timaru District</option>")
        str.Send("<option value=""Ladbrooks"">Ladbrooks</option>")
        str.Send("<option value=""Lake Coleridge"">Lake Coleridge</option>")
        str.Send("<option value=""Lake Hood"">Lake Hood</option>")
        str.Send("<option value=""Lake Tekapo"">Lake Tekapo</option>")
        str.Send("<option value=""Leeston"">Leeston</option>")
        str.Send("<option value=""Leithfield Beach"">Leithfield Beach</option>")
        str.Send("<option value=""Leithfield"">Leithfield</option>")
        str.Send("<option value=""Levels"">Levels</option>")
        str.Send("<option value=""Lewis Pass"">Lewis Pass</option>")
        str.Send("<option value=""Lincoln"">Lincoln</option>")
        str.Send("<option value=""Linwood North"">Linwood North</option>")
        str.Send("<option value=""Linwood"">Linwood</option>")
        str.Send("<option value=""Little River"">Little River</option>")
        str.Send("<option value=""Loburn North"">Loburn North</option>")
        str.Send("<option value=""Loburn"">Loburn</option>")
        str.Send("<option value=""Lyttelton Harbour"">Lyttelton Harbour</option>")
        str.Send("<option value=""Lyttelton"">Lyttelton</option>")
        str.Send("<option value=""Mairehau"">Mairehau</option>")
        str.Send("<option value=""Mairehau"">Mairehau</option>")
        str.Send("<option value=""Makikihi"">Makikihi</option>")
        str.Send("<option value=""Mandeville"">Mandeville</option>")
        str.Send("<option value=""Maori Hill"">Maori Hill</option>")
        str.Send("<option value=""Marchwiel"">Marchwiel</option>")
        str.Send("<option value=""Marshland"">Marshland</option>")
        str.Send("<option value=""Maungati"">Maungati</option>")
        ' Mayfield's value keeps its suffix here, exactly as at arrNZItems[8], so the City text is
        ' the same in both lists.
        str.Send("<option value=""Mayfield - Ashburton District"">Mayfield - Ashburton District</option>")
        str.Send("<option value=""Mccormacks Bay"">Mccormacks Bay</option>")
        str.Send("<option value=""Merivale - Christchurch City"">Merivale - Christchurch City</option>")
        str.Send("<option value=""Methven"">Methven</option>")
        str.Send("<option value=""Middleton"">Middleton</option>")
        str.Send("<option value=""Moncks Bay"">Moncks Bay</option>")
        str.Send("<option value=""Moncks Spur"">Moncks Spur</option>")
        str.Send("<option value=""Motukarara"">Motukarara</option>")
        str.Send("<option value=""Motunau"">Motunau</option>")
        str.Send("<option value=""Mountainview"">Mountainview</option>")
        ' Suffixed names sort by their first words. Mt Cook - Mackenzie District therefore sits
        ' among the other Mt entries in this list, not near the other Mackenzie suburbs.
        str.Send("<option value=""Mt Cook - Mackenzie District"">Mt Cook - Mackenzie District</option>")
        str.Send("<option value=""Mt Lyford"">Mt Lyford</option>")
        str.Send("<option value=""Mt Pleasant"">Mt Pleasant</option>")
        str.Send("<option value=""Mt Somers"">Mt Somers</option>")
        str.Send("<option value=""Murray Aynsley"">Murray Aynsley</option>")
        str.Send("<option value=""Netherby"">Netherby</option>")
        str.Send("<option value=""New Brighton North"">New Brighton North</option>")
        str.Send("<option value=""New Brighton South"">New Brighton South</option>")
        str.Send("<option value=""New Brighton"">New Brighton</option>")
        str.Send("<option value=""Normanby - South Canterbury"">Normanby - South Canterbury</option>")
        str.Send("<option value=""North Beach"">North Beach</option>")
        str.Send("<option value=""Northcote"">Northcote</option>")
        str.Send("<option value=""Northshore"">Northshore</option>")
        str.Send("<option value=""Northwood"">Northwood</option>")
        str.Send("<option value=""Oacklands"">Oacklands</option>")
        str.Send("<option value=""Oceanview"">Oceanview</option>")
        str.Send("<option value=""Ohoka"">Ohoka</option>")
        str.Send("<option value=""Okains Bay"">Okains Bay</option>")
        str.Send("<option value=""Okuku"">Okuku</option>")
        str.Send("<option value=""Opawa"">Opawa</option>")
        str.Send("<option value=""Orari Bridge"">Orari Bridge</option>")
        str.Send("<option value=""Orari"">Orari</option>")
        str.Send("<option value=""Ouruhia"">Ouruhia</option>")
        str.Send("<option value=""Oxford"">Oxford</option>")
        str.Send("<option value=""Papanui"">Papanui</option>")
        str.Send("<option value=""Paparua"">Paparua</option>")
        str.Send("<option value=""Pareora"">Pareora</option>")
        str.Send("<option value=""Parklands"">Parklands</option>")
        str.Send("<option value=""Parkside"">Parkside</option>")
        str.Send("<option value=""Parnassus"">Parnassus</option>")
        str.Send("<option value=""Pegasus"">Pegasus</option>")
        str.Send("<option value=""Phillipstown"">Phillipstown</option>")
        str.Send("<option value=""Pigeon Bay"">Pigeon Bay</option>")
        str.Send("<option value=""Pines Beach"">Pines Beach</option>")
        str.Send("<option value=""Pleasant Point"">Pleasant Point</option>")
        str.Send("<option value=""Port Levy"">Port Levy</option>")
        str.Send("<option value=""Prebbleton"">Prebbleton</option>")
        str.Send("<option value=""Purau"">Purau</option>")
        str.Send("<option value=""Queenspark"">Queenspark</option>")
        str.Send("<option value=""Rakaia"">Rakaia</option>")
        str.Send("<option value=""Rangiora"">Rangiora</option>")
        str.Send("<option value=""Redcliffs"">Redcliffs</option>")
        str.Send("<option value=""Redruth"">Redruth</option>")
        str.Send("<option value=""Redwood"">Redwood</option>")
        str.Send("<option value=""Riccarton Park"">Riccarton Park</option>")
        str.Send("<option value=""Riccarton"">Riccarton</option>")
        str.Send("<option value=""Richmond Hill"">Richmond Hill</option>")
        str.Send("<option value=""Richmond"">Richmond</option>")
        str.Send("<option value=""Robinson Bay"">Robinson Bay</option>")
        str.Send("<option value=""Roimata"">Roimata</option>")
        str.Send("<option value=""Rolleston"">Rolleston</option>")
        str.Send("<option value=""Rotherham"">Rotherham</option>")
        str.Send("<option value=""Russley"">Russley</option>")
        str.Send("<option value=""Scarborough"">Scarborough</option>")
        str.Send("<option value=""Scargill"">Scargill</option>")
        str.Send("<option value=""Seaview - Timaru District"">Seaview - Timaru District</option>")
        str.Send("<option value=""Sefton"">Sefton</option>")
        str.Send("<option value=""Sheffield"">Sheffield</option>")
        str.Send("<option value=""Shirley"">Shirley</option>")
        str.Send("<option value=""Smithfield"">Smithfield</option>")
        str.Send("<option value=""Sockburn"">Sockburn</option>")
        str.Send("<option value=""Somerfield"">Somerfield</option>")
        str.Send("<option value=""South Brighton"">South Brighton</option>")
        str.Send("<option value=""Southbridge"">Southbridge</option>")
        str.Send("<option value=""Southbrook"">Southbrook</option>")
        str.Send("<option value=""SouthShore"">SouthShore</option>")
        str.Send("<option value=""Spencerville"">Spencerville</option>")
        str.Send("<option value=""Spreydon"">Spreydon</option>")
        str.Send("<option value=""Springbank"">Springbank</option>")
        str.Send("<option value=""Springfield - Selwyn District"">Springfield - Selwyn District</option>")
        str.Send("<option value=""St Albans"">St Albans</option>")
        ' St Andrews - Waimate District and St Andrews Hill are separate entries in different
        ' districts, at table indexes 270 and 126. In this list, which is not split by district,
        ' the suffix is what tells them apart.
        str.Send("<option value=""St Andrews - Waimate District"">St Andrews - Waimate District</option>")
        str.Send("<option value=""St Andrews Hill"">St Andrews Hill</option>")
        str.Send("<option value=""St Martins"">St Martins</option>")
        str.Send("<option value=""Stewarts Gully"">Stewarts Gully</option>")
        str.Send("<option value=""Strowan"">Strowan</option>")
        str.Send("<option value=""Styx"">Styx</option>")
        str.Send("<option value=""Summerhill"">Summerhill</option>")
        str.Send("<option value=""Sumner"">Sumner</option>")
        str.Send("<option value=""Swannanoa"">Swannanoa</option>")
        str.Send("<option value=""Sydenham"">Sydenham</option>")
        str.Send("<option value=""Tai Tapu"">Tai Tapu</option>")
        str.Send("<option value=""Takamatua"">Takamatua</option>")
        str.Send("<option value=""Te Moana"">Te Moana</option>")
        str.Send("<option value=""Templeton"">Templeton</option>")
        str.Send("<option value=""Temuka"">Temuka</option>")
        str.Send("<option value=""Timaru Central"">Timaru Central</option>")
        str.Send("<option value=""Tinwald"">Tinwald</option>")
        str.Send("<option value=""Tuahiwi"">Tuahiwi</option>")
        str.Send("<option value=""Tumara Park"">Tumara Park</option>")
        str.Send("<option value=""Twizel"">Twizel</option>")
        str.Send("<option value=""Upper Riccarton"">Upper Riccarton</option>")
        str.Send("<option value=""Waddington"">Waddington</option>")
        str.Send("<option value=""Waiau"">Waiau</option>")
        str.Send("<option value=""Waihaorunga"">Waihaorunga</option>")
        str.Send("<option value=""Waikari"">Waikari</option>")
        str.Send("<option value=""Waikuku Beach"">Waikuku Beach</option>")
        str.Send("<option value=""Waikuku"">Waikuku</option>")
        str.Send("<option value=""Waimataitai"">Waimataitai</option>")
        str.Send("<option value=""Waimate"">Waimate</option>")
        str.Send("<option value=""Wainoni"">Wainoni</option>")
        str.Send("<option value=""Wainui"">Wainui</option>")
        str.Send("<option value=""Waipara"">Waipara</option>")
        str.Send("<option value=""Waitikiri"">Waitikiri</option>")
        str.Send("<option value=""Waltham"">Waltham</option>")
        str.Send("<option value=""Washdyke"">Washdyke</option>")
        str.Send("<option value=""Watlington"">Watlington</option>")
        str.Send("<option value=""West Eyreton"">West Eyreton</option>")
        str.Send("<option value=""Westburn"">Westburn</option>")
        str.Send("<option value=""WestEnd"">WestEnd</option>")
        str.Send("<option value=""Westhaven"">Westhaven</option>")
        str.Send("<option value=""Westlake"">Westlake</option>")
        str.Send("<option value=""Westmorland"">Westmorland</option>")
        str.Send("<option value=""Whitecliffs"">Whitecliffs</option>")
        str.Send("<option value=""Wigram"">Wigram</option>")
        str.Send("<option value=""Winchester"">Winchester</option>")
        str.Send("<option value=""Windsor"">Windsor</option>")
        str.Send("<option value=""Windwhistle"">Windwhistle</option>")
        ' Like the other suffixed names, this value keeps the exact string at arrNZItems[263],
        ' suffix included. The City value is then the same before and after a Waimakariri choice.
        str.Send("<option value=""Woodend - Wainmakarri District"">Woodend - Wainmakarri District</option>")
        str.Send("<option value=""Woodend Beach"">Woodend Beach</option>")
        str.Send("<option value=""Wooston"">Wooston</option>")
        ' No option in this list is marked selected. Until the user clicks a suburb, the City list
        ' has no selected option.
        str.Send("<option value=""Yaldhurst"">Yaldhurst</option>")
        ' Closing the City list ends the markup. The break after it is the last piece added before
        ' HTMLsource is read.
        str.Send("</select><br/>")

        ' Returns the accumulated markup. The caller must place it inside the form named by
        ' frmName for the district handler to find the City list.
        Return str.HTMLsource

    End Function


End Class
