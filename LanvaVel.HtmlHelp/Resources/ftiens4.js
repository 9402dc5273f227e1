// Contents tree of the web output. _tree.js builds it with gFld, insFld, gLnk and insDoc;
// initializeDocument draws it into the element "tree" and opens the first page in the frame "main".
var foldersTree, firstLink = null, USETEXTLINKS = 1;
function gFld(name, link, open) { return { name: name, link: link, open: open == 1, children: [] }; }
function gLnk(target, name, link) { return { name: name, link: link }; }
function insFld(parent, folder) { parent.children.push(folder); return folder; }
function insDoc(parent, doc) { parent.children.push(doc); return doc; }
function drawNode(node) {
  var li = document.createElement("li");
  if (node.link && !firstLink) firstLink = node.link;
  var a = document.createElement("a");
  a.textContent = node.name;
  if (node.link) { a.href = node.link; a.target = "main"; }
  if (node.children) {
    li.className = "book";
    var ul = document.createElement("ul");
    ul.style.display = node.open ? "block" : "none";
    a.onclick = function () { ul.style.display = ul.style.display == "none" ? "block" : "none"; return !!node.link; };
    li.appendChild(a);
    for (var i = 0; i < node.children.length; i++) ul.appendChild(drawNode(node.children[i]));
    li.appendChild(ul);
  } else {
    li.className = "page";
    li.appendChild(a);
  }
  return li;
}
function initializeDocument() {
  var ul = document.createElement("ul");
  for (var i = 0; i < foldersTree.children.length; i++) ul.appendChild(drawNode(foldersTree.children[i]));
  var title = document.createElement("h3");
  title.textContent = foldersTree.name;
  var tree = document.getElementById("tree");
  tree.appendChild(title);
  tree.appendChild(ul);
  if (firstLink && parent.main) parent.main.location.href = firstLink;
}
