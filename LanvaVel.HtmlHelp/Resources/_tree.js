// Tree data of the web output; the build writes it anew from the contents.
foldersTree = gFld("Contents", "", 1);
