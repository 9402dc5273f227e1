// Browser facts for the tree script.
var ua = navigator.userAgent.toLowerCase();
