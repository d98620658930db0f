// Script the program's pages share: the page's parameters and its error message.
var paramData = {};

function ShowError(title, message) {
    $('<div class="ShowError"></div>').append($('<b></b>').text(title + ': '), document.createTextNode(message)).prependTo('body');
}
