// DocView collection view: a tree node chosen loads its details by callback and is kept in the
// hidden state field (field 6 the node, field 7 a document's id); "mail me" sends the ticked nodes.
function docViewState() {
  var field = document.querySelector('.hidStuff');
  return { field: field, parts: field ? field.value.split('|') : [] };
}

function loadEvent() {
  document.addEventListener('click', function (e) {
    var link = e.target.closest ? e.target.closest('.TreeView a.node') : null;
    if (!link) return;
    var id = link.parentNode.getAttribute('data-id') || '';
    if (id.indexOf('ent') !== 0 || typeof DetailsCallBack === 'undefined') return;
    e.preventDefault();
    var selected = document.querySelectorAll('.TreeView li.selected');
    for (var i = 0; i < selected.length; i++) selected[i].classList.remove('selected');
    link.parentNode.classList.add('selected');
    var state = docViewState();
    if (state.field && state.parts.length > 7) {
      state.parts[6] = id;
      state.parts[7] = '';
      state.field.value = state.parts.join('|');
    }
    DetailsCallBack.Callback(id);
  });
}

function mailMe() {
  var nodes = [], boxes = document.querySelectorAll('.TreeView input[type=checkbox]:checked');
  for (var i = 0; i < boxes.length; i++) nodes.push(boxes[i].name.replace('checker_p_', ''));
  if (nodes.length === 0) {
    var state = docViewState();
    if (state.parts[7]) nodes.push('ent' + state.parts[7]);
    else if (state.parts[6]) nodes.push(state.parts[6]);
  }
  if (nodes.length === 0) return;
  dlgFeedback.Show();
  CommandWithFeedbackCallback.Callback('mailme', nodes.join(';'));
}
