#!/usr/bin/env python3
"""Post-processes Mono's `xsd X.xsd /d /l:VB` output for the typed DataSets of this part.

Usage: dsgen.py <generated.vb> <output.vb> [fragment.vb ...]
- Tables inherit AutoDataTable(Of XRow) (typed Select/SelectNO/Watchout) instead of DataTable.
- Table constructors are Public, as other parts create tables (New WebServerDataSet.RECORDSTATEXDataTable).
- The DataSet's serialization constructor calls DataSet(info, context, false), as the generated
  constructor adds the tables and rows itself.
- Members that the hand-kept fragment files already define are removed, and classes that the
  fragments also declare become Partial.
- Members nothing calls are left out: row-change events and their handlers, IsXNull/SetXNull,
  AddXRow(column values...) and the non-generic GetEnumerator (the base class enumerates rows).
"""
import re, sys

def logical(lines):
    """Yields (start, end, text) of logical lines (joined on a trailing ' _')."""
    i = 0
    while i < len(lines):
        j = i
        parts = [lines[i].strip()]
        while lines[j].rstrip().endswith(' _') and j + 1 < len(lines):
            j += 1
            parts.append(lines[j].strip())
        yield i, j, ' '.join(p[:-1].rstrip() if p.endswith(' _') else p for p in parts)
        i = j + 1

def strip_attrs(text):
    text = text.strip()
    while text.startswith('<'):
        depth = 0
        for k, ch in enumerate(text):
            if ch == '<': depth += 1
            elif ch == '>':
                depth -= 1
                if depth == 0:
                    text = text[k + 1:].strip()
                    break
        else:
            break
    return text

MODS = r'(?:(?:Public|Private|Friend|Protected|Shared|Overrides|Overloads|Overridable|Shadows|ReadOnly|WriteOnly|Default|Partial|MustInherit|NotInheritable|WithEvents)\s+)*'
DECL = re.compile(r'^' + MODS + r'(Sub|Function|Property|Event|Delegate\s+Sub|Delegate\s+Function|Class)\s+(\w+|\[\w+\])\s*(\((.*?)\))?', re.I)
FIELD = re.compile(r'^' + MODS + r'(\w+)\s+As\s+', re.I)

def norm_type(t):
    t = t.strip()
    for p in ('Global.', 'System.Runtime.Serialization.', 'System.Data.', 'System.'):
        t = t.replace(p, '')
    return t

def sig(params):
    if not params or not params.strip():
        return ()
    out = []
    for p in re.split(r',(?![^(]*\))', params):
        m = re.search(r'\bAs\s+([\w.]+(?:\(\))?)', p)
        out.append(norm_type(m.group(1)) if m else '?')
    return tuple(out)

def parse(lines, lo, hi, indent):
    """Members of a class body lines[lo:hi] whose declarations sit at `indent` spaces."""
    members = []
    gen = list(logical(lines[lo:hi]))
    k = 0
    while k < len(gen):
        s, e, text = gen[k]
        s += lo; e += lo
        raw = lines[s]
        if not text or len(raw) - len(raw.lstrip()) != indent or text.startswith("'"):
            k += 1
            continue
        decl = strip_attrs(text)
        m = DECL.match(decl)
        if m:
            kind = m.group(1).split()[0].lower() if not m.group(1).lower().startswith('delegate') else 'delegate'
            name = m.group(2).strip('[]')
            key = (kind, name.lower(), sig(m.group(4)) if kind in ('sub', 'function') else ())
            end = e
            if kind in ('sub', 'function', 'property', 'class'):
                closer = re.compile(r'^' + ' ' * indent + r'End ' + kind + r'\b', re.I)
                end = e + 1
                while not closer.match(lines[end]):
                    end += 1
            members.append(dict(key=key, kind=kind, name=name, start=s, declend=e, end=end, decl=decl, text=text))
            while k < len(gen) and gen[k][0] + lo <= end:
                k += 1
            continue
        m = FIELD.match(decl)
        if m and not decl.lower().startswith(('inherits', 'implements', 'end ', 'option ')):
            members.append(dict(key=('field', m.group(1).lower(), ()), kind='field', name=m.group(1), start=s, declend=e, end=e, decl=decl, text=text))
        k += 1
    return members

def classes(lines):
    """Top-level classes: name -> (start, end, members, nested{name: (start, end, members, has_attrs)})."""
    out = {}
    for m in parse(lines, 0, len(lines), 0):
        if m['kind'] != 'class':
            continue
        mem = parse(lines, m['declend'] + 1, m['end'], 4)
        nested = {}
        for n in mem:
            if n['kind'] == 'class':
                nested[n['name']] = dict(m=n, members=parse(lines, n['declend'] + 1, n['end'], 8))
        out[m['name']] = dict(m=m, members=mem, nested=nested)
    return out

def main():
    gen_path, out_path, frags = sys.argv[1], sys.argv[2], sys.argv[3:]
    lines = open(gen_path, encoding='utf-8').read().split('\n')
    fragtext = ''
    have = {}      # (class path) -> set(keys)
    fragclasses = {}
    for f in frags:
        fl = open(f, encoding='utf-8').read().split('\n')
        fragtext += '\n'.join(fl)
        for cname, c in classes(fl).items():
            have.setdefault((cname,), set()).update(x['key'] for x in c['members'])
            fragclasses[(cname,)] = c['m']['text']
            for nname, n in c['nested'].items():
                have.setdefault((cname, nname), set()).update(x['key'] for x in n['members'])
                fragclasses[(cname, nname)] = n['m']['text']
    drop = set()     # line numbers to delete
    edits = {}       # line number -> new text
    def remove(m):
        drop.update(range(m['start'], m['end'] + 1))
        # also the blank line after the member
        if m['end'] + 1 < len(lines) and not lines[m['end'] + 1].strip():
            drop.add(m['end'] + 1)
    def unneeded(m, cname, tname):
        n = m['name']
        if m['kind'] == 'event':
            return True
        if m['kind'] == 'sub' and n in ('OnRowChanged', 'OnRowChanging', 'OnRowDeleted', 'OnRowDeleting'):
            return True
        if m['kind'] in ('sub', 'function') and re.match(r'^(Is\w+Null|Set\w+Null)$', n):
            return True
        if m['kind'] == 'function' and n == 'GetEnumerator':
            return True
        if m['kind'] == 'function' and n.startswith('Add') and n.endswith('Row') and m['key'][2] != (tname[:-len('DataTable')] + 'Row',):
            return True
        if m['kind'] in ('delegate', 'class') and n.endswith(('RowChangeEventHandler', 'RowChangeEvent')):
            return not re.search(r'\b' + n + r'\b', fragtext)
        return False
    cls = classes(lines)
    for cname, c in cls.items():
        path = (cname,)
        if path in fragclasses:
            edits[c['m']['declend']] = lines[c['m']['declend']].replace('Public Class', 'Partial Public Class')
        for m in c['members']:
            if m['kind'] != 'class' and (m['key'] in have.get(path, ()) or unneeded(m, cname, '')):
                remove(m)
            elif m['kind'] == 'class' and unneeded(m, cname, ''):
                remove(m)
        for nname, n in c['nested'].items():
            npath = (cname, nname)
            if n['m']['start'] in drop:
                continue
            if nname.endswith('DataTable'):
                row = nname[:-len('DataTable')] + 'Row'
                for i in range(n['m']['declend'] + 1, n['m']['declend'] + 4):
                    if lines[i].strip() == 'Inherits System.Data.DataTable':
                        edits[i] = lines[i].replace('System.Data.DataTable', 'AutoDataTable(Of %s)' % row)
                    if lines[i].strip() == 'Implements System.Collections.IEnumerable':
                        drop.add(i)
                # tables are made by other parts too (New WebServerDataSet.RECORDSTATEXDataTable)
                for m in n['members']:
                    if m['key'] == ('sub', 'new', ()):
                        edits[m['start']] = lines[m['start']].replace('Friend Sub New()', 'Public Sub New()')
            if npath in fragclasses:
                # the fragment may carry the class attributes and the Inherits line already
                if fragclasses[npath].lstrip().startswith('<'):
                    drop.update(range(n['m']['start'], n['m']['declend']))
                    edits[n['m']['declend']] = lines[n['m']['declend']]
                edits[n['m']['declend']] = edits.get(n['m']['declend'], lines[n['m']['declend']]).replace('Public Class', 'Partial Public Class')
            for m in n['members']:
                if m['key'] in have.get(npath, ()) or unneeded(m, cname, nname):
                    remove(m)
    out = []
    skip_header = True
    for i, l in enumerate(lines):
        if skip_header:
            if l.startswith('Option '):
                skip_header = False
            else:
                continue
        if i in drop:
            continue
        out.append(edits.get(i, l))
    text = '\n'.join(out)
    text = re.sub(r"\n\n'\n'This source code was auto-generated by MonoXSD\n'\n", "\n\n' Generated by Mono's xsd from %s and trimmed by dsgen.py (see gen-datasets.sh).\n" % gen_path.split('/')[-1].replace('.vb', '.xsd'), text)
    # DataSet(info, context) would read schema and rows itself before the generated constructor adds
    # the tables again; the three-argument form leaves that to the generated constructor.
    text = text.replace('        MyBase.New(info, context)\n        If (Me.IsBinarySerialized', '        MyBase.New(info, context, false)\n        If (Me.IsBinarySerialized')
    if '_schemaSerializationMode' in fragtext and not re.search(r'Private _schemaSerializationMode', fragtext):
        text = re.sub(r'(\n    Private table)', '\n    Private _schemaSerializationMode As System.Data.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema\n    \\1', text, count=1)
    # one tab per indent level and empty blank lines keep the files small
    text = '\n'.join(('\t' * ((len(l) - len(l.lstrip(' '))) // 4) + l.strip(' ')).rstrip() for l in text.split('\n'))
    text = re.sub(r'\n{3,}', '\n\n', text)
    open(out_path, 'w', encoding='utf-8').write(text)

main()
