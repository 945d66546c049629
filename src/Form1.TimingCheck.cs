using System;
using System.IO;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace BELVIFEN
{
	public partial class Form1: Form
	{
		//******************** links ***********************
		// converts a numeric constant (mantissa, fraction, exponent, timebase) into a link
		public Link str2link( String name, Module module, int ln )
		{
			String[] name3;		// pass to split as array
			String del, strx, first;
			int exp, x, n, dec_digits;
			long man, frac, abexp;
			bool no_exp, exp_seen, base_seen, point_seen, man_seen;
			Link link;

			// Case-folding first lets the 'e', 'd', 'b' markers and their lowercase forms all
			// match the uppercase checks below.
			name = name.ToUpper();
			no_exp = name.IndexOf( "E" ) < 0;		// no 'e' no exponents
			// drop a trailing exponent marker
			if( name.Substring( name.Length - 1, 1 ) == "E" )
				name = name.Substring( 0, name.Length - 1 );
			// Each marker gets a comma before it, so Split leaves every field starting with its
			// marker; "12.5D3B2" becomes "12", "P5", "D3", "B2".
			strx = name.Replace( "D", ",D" );
			// 'E' is rewritten to the same ",D" field as 'D', so both spellings feed one exponent.
			strx = strx.Replace( "E", ",D" );
			strx = strx.Replace( "B", ",B" );
			strx = strx.Replace( ".", ",P" );
			// Empty fields appear when a marker leads the string or two markers meet; the loop
			// skips them.
			name3 = strx.Split( new Char[] {','} );
			exp = 0; exp_seen = false;
			x = 0; base_seen = false;
			man = 0; man_seen = false;
			frac = 0; point_seen = false;
			dec_digits = 0;
			for (n = 0; n < name3.Length; n++) {
				del = name3[n];		// 'D' exponent, 'B' timebase, 'P' fraction, else mantissa
				if (del == "")
					continue;
				first = del.Substring( 0, 1 );		// check the first char in our split string
				switch (first) {
				case "D":
					// A repeated field is reported but still processed: exponents and timebases
					// add up, and a second fraction or mantissa replaces the first.
					if (exp_seen)
						dummy_module.errors.Add( ln, "illegal constant(" + name + "), item(" + del + ")" );
					exp = (int)(exp + Uty.str2ll( del.Substring( 1, del.Length - 1 ) ));
					exp_seen = true;
					break;
				case "B":
					if (base_seen)
						dummy_module.errors.Add( ln, "illegal constant(" + name + ")b" );
					x = (int)(x + Uty.str2ll( del.Substring( 1, del.Length - 1 ) ));
					base_seen = true;
					break;
				case "P":
					if (point_seen)
						dummy_module.errors.Add( ln, "illegal constant(" + name + ")c" );
					// The digit count of the fraction is kept, so leading zeros still count: ".05"
					// gives frac 5 with two digits.
					dec_digits = del.Length - 1;
					frac = Uty.str2ll( del.Substring( 1, dec_digits ) );
					point_seen = true;
					break;
				default:
					if (man_seen)
						dummy_module.errors.Add( ln, "illegal constant(" + name + ")d" );
					man = Uty.str2ll( del );
					man_seen = true;
					break;
				}
			}
			// A decimal point or a negative exponent needs a scaled mantissa, so the
			// decimal-to-binary conversion path below is forced.
			if (point_seen)
				no_exp = false;
			if (exp_seen && exp < 0)
				no_exp = false;
			if (point_seen) {	// move the fraction into the mantissa
				// The fraction is moved into the mantissa by lowering the decimal exponent; 12.5
				// becomes man 125 with exp -1.
				exp -= dec_digits;
				man = (long)(man * Module1.pow( 10d, (double)dec_digits ) + frac);
			}
			link = new Link( name, module );
			link.exp = new Wire( name + "_exp", module );
			if (!no_exp) {
				// 10**exp = 2**(3*exp) * 1.25**exp
				abexp = (long)(0.322 * exp);
				// no_exp is always false on this path, so its value is passed straight through to
				// set_prop.
				link.man.set_prop( no_exp, 0, 0, (long)(man * Module1.pow( 1.25, (double)exp ) / Module1.pow( 2d, (double)abexp )) );
				link.exp.set_prop( true, 0, 0, exp * 3 + abexp + x );
			} 
			else if (exp != 0) {	// there was an exponent
				// This branch only runs with a positive exponent and no point, so 5^exp is an
				// integer and the product stays exact; the factor 2^exp goes to the exponent wire.
				link.man.set_prop( no_exp, 0, 0, (long)(man * Module1.pow( 5d, exp )) );	//( 10** exp ) = ( 2** exp * 5** exp )
				link.exp.set_prop( true, 0, 0, (long)(exp + x) );
			} 
			else {
				// With no exponent, the mantissa is stored unchanged and only the timebase x goes
				// to the exponent wire.
				link.man.set_prop( no_exp, 0, 0, man );
				link.exp.set_prop( true, 0, 0, (long)x );
			}
			link.man.specified = true;
			// An exponent wire with no width and no bias holds no information, so the link carries
			// no exponent wire.
			if (link.exp == null || link.exp.width == 0 && link.exp.bias == 0)
				link.exp = null;
			else
				link.exp.specified = true;
			link.specified = true;
			return link;
		}

		// Get input link.
		// A name that is not an identifier is a constant and is converted by str2link().
		//////////////////////////////////////////////////////////////
		public Link get_inlink( Func parent_func, Var inname, bool accept_undef, List<Link> defined_links, 
			List<Link> undefined_links, string msg, IndentedList list, Errors compile_errors, int ln )		// wire in name, msg = parameter name for error
		{
			Link found_link,		// found link - final return value
				tmp_link=null;		// temp link
			// Only names that start with a letter or underscore count as link names; "3" or
			// "1.5e2" fall through to str2link.
			Regex magic= new Regex(@"^[a-zA-Z_][0-9a-zA-Z_]{0,}$");			// identifier, otherwise a constant
			found_link = null;

			if( magic.IsMatch( inname.name ) ) {
				// A defined link is returned as is, and the first match wins if a name is listed
				// twice.
				foreach (Link tmp_inlink in defined_links) {
					if (tmp_inlink.name == inname.name)
						return tmp_inlink;		// returns first found
				}
				// A forward reference gets a placeholder that waits in undefined_links until
				// get_outlink defines it with the same name.
				if (accept_undef) {	// make new link and return it
					tmp_link = new Link( inname );
					undefined_links.Add( tmp_link );	// set the undef link into the holder.
					found_link = tmp_link;					// then update return value
				} else {
					// Temporaries do not raise an error here, but the caller still receives null.
					if( !inname.is_tmp )
						compile_errors.Add( ln, "link(" + inname.name + ") not defined a" );
					found_link = null;
				}
			}
			else {
				// Every constant is built on dummy_module, whatever module asked for it.
				found_link = str2link( inname.name, dummy_module, ln );
			}
			return found_link;
		}

		// Get output link for a module, used in load routine.
		//////////////////////////////////////////////////////////////////
		public Link get_outlink( Func parent_func, String outname, List<Link> defined_links, 
			List<Link> undefined_links, String msg, Module module, int ln )	// msg is for why the link is being referenced
		{
			String mma;
			bool exists;
			Link tmp_link = null;

			if (outname == null || outname == "") 
				return null;
			// iterate through link lists
			foreach (Link defined_link in defined_links) {
				if (defined_link.name == outname) {
					dummy_module.errors.Add( ln, "link(" + outname + ") defined more than once" );		// error, redefined link
					mma = "  stored links: ";
					foreach (Link found_link in defined_links)
						mma += found_link.name + " ";
					compile_errors.Add( ln, mma );		// show list of defined links
					return null;
				}
			}
			exists = false;		// indicates if link in undef list or not
			foreach (Link undefined_link in undefined_links) {
				if (undefined_link.name == outname) {
					tmp_link = undefined_link;
					exists = true;
					break;		// breaks loop
				}
			}
			// Promoting the placeholder keeps every earlier reference to it pointing at the same
			// object.
			if (exists) {	// if the link is in the undefined list, it is now defined
				undefined_links.Remove( tmp_link );
				defined_links.Add( tmp_link );
			} else {		// if the link is not in the undefined list and is not defined, create and add to defined list
				tmp_link = new Link( outname, module );
				defined_links.Add( tmp_link );		// added to links list
			}
			return tmp_link;
		}

		// evaluation
		/////////////
		public void timing_init( Module module, IndentedList list )
		{
			if (module == null) {		// module is null, indicate error
				list.Add( "*** error(timing_init): module is null" );
			} else {
				// set all wires and nodes done and used to false.
				foreach (WirePair inport_tmp in module.inports) {
					if (inport_tmp.local != null) {
						inport_tmp.local.done = false;
						inport_tmp.local.used = false;
					}
					if (inport_tmp.external != null) {
						inport_tmp.external.done = false;
						inport_tmp.external.used = false;
					}
				}
				foreach (WirePair outport_tmp in module.outports) {
					if (outport_tmp.local != null) {
						outport_tmp.local.done = false;
						outport_tmp.local.used = false;
					}
					if (outport_tmp.external != null) {
						outport_tmp.external.done = false;
						outport_tmp.external.used = false;
					}
				}
				// Nodes without a left wire are skipped entirely, and their done flag is not
				// reset.
				foreach (Node tmp_node in module.nodes) {
					if (tmp_node.left_wire == null)
						continue;
					tmp_node.done = false;
					tmp_node.left_wire.done = false;
					tmp_node.left_wire.used = false;
				}
				// call the init fn for all sub modules, deals with
				// hierarchical models.
				foreach (Module submodule in module.modules)
					timing_init( submodule, list );
			}
		}

		// marks the wire done and follows it through the module ports
		public void wire_done( Wire wire, IndentedList list )
		{
			wire.done = true;
			if (wire.outports != null) {
				foreach (WirePair tmp in wire.outports) {
					// An outport that is not io passes the value to the outer side, and an io port
					// passes it into the inner side, so done spreads across module borders.
					if (!tmp.io) {
						if (tmp.external != null)
							wire_done( tmp.external, list );
					} else if (tmp.local != null)
						wire_done( tmp.local, list );
				}
			}
		}

		//******************** registering ***************************
		// inserts regs in multiple useage lines
		public void insert_reg( List<InsRegItem> ins_regs, IndentedList list )
		{
			Wire src_wire, copy_wire;
			ModWire mod_wire;
			Node src_node;
			ModWire tmp_mod_wire;
			Module module;
			Node new_node;
			foreach (InsRegItem ins_reg in ins_regs) {
				mod_wire = ins_reg.mod_wire;
				src_node = ins_reg.node;
				module = ins_reg.module;
				src_wire = mod_wire.wire;			// set var to avoid multiple calls
				// Registering the wire in place is cheaper, but only works for its first use and
				// only if it has a driving node.
				if (!src_wire.used && !src_wire.registered && src_wire.src != null) {
					// if not used yet, register the wire itself
					src_wire.used = true;
					src_wire.registered = true;
					src_wire.clock_delay += 1;
					src_wire.logic_delay = 0d;
					src_wire.trans_delay(  );
				} else if (src_wire.delaied_wire != null) {	// already replaced
					// replace ref
					src_wire.dests.Remove( mod_wire );				// remove from list
					src_wire.delaied_wire.dests.Add( mod_wire );	// add to the new links dest list
					mod_wire.wire = src_wire.delaied_wire;		// replace the mod_wire wire ptr 
				} else {
					// This builds a copy wire driven by a new one-clock register node that reads
					// src_wire, then moves the current use over to the copy.
					src_wire.dests.Remove( mod_wire );		// remove from dest list of original
					copy_wire = new Wire( src_wire.abs_name + "_t" + (src_wire.tim_gen + 1) + "a", module );
					copy_wire.tim_gen = src_wire.tim_gen + 1;
					src_wire.delaied_wire = copy_wire;
					copy_wire.copy(src_wire);
					tmp_mod_wire = module.mod_wire( src_wire, 0, 0 );
					new_node = new Node( copy_wire, 1 );
					module.nodes.Add( new_node );
					copy_wire.src = new_node;
					new_node.right_wires.Add( tmp_mod_wire );
					tmp_mod_wire.node = new_node;
					src_wire.dests.Add( tmp_mod_wire );
					copy_wire.dests.Add( mod_wire );
					// The consuming node's inputs are repointed too, so it reads the delayed value
					// rather than the original.
					foreach (ModWire tmp_wire in src_node.right_wires) {
						if (tmp_wire.wire == src_wire)		// change node tmp_wire to point to
							tmp_wire.wire = copy_wire;			// the copy of the tmp_wire
					}
					new_node.done = true;
					copy_wire.registered = true;
					copy_wire.used = true;
					copy_wire.done = true;
					copy_wire.logic_delay = 0d;
					// The copy is one clock later than its source, and logic delay starts again
					// from zero after the register.
					copy_wire.clock_delay = src_wire.clock_delay + 1;
					copy_wire.trans_delay(  );
					src_wire.used = true;
				}
			}
		}

		// identifies modules that need syncronization, ie. that hold registered wires
		public bool set_sync( Module module )
		{
			bool rtn;
			rtn = false;
			// The whole list and every submodule are always walked, even once rtn is true, because
			// each submodule's sync flag is set on the way.
			foreach (Node tmp_node in module.nodes) {
				if (tmp_node.left_wire != null && tmp_node.left_wire.registered)
					rtn = true;
			}
			foreach (Module module_ptr in module.modules) {
				if (set_sync( module_ptr ))
					rtn = true;	// returns true if anything in this level or lower has sync.
			}
			module.sync = rtn;
			return rtn;
		}

		// aligns the clock delays of outputs that belong together (mantissa, exp, of, uf, nan)
		public void sync_link( Module module, IndentedList list )
		{
			// different_exp holds the largest clock delay found so far in the current group.
			int different_exp;
			WirePair first_exp;
			List<WirePair> similar_exp;
			string cur_link_name = null;
			string new_link_name = null;
			first_exp = null;
			different_exp = 0;
			similar_exp = new List<WirePair>(  );
			foreach (WirePair outport in module.outports) {
				// Groups depend on port order: a base output must come directly before its _exp,
				// _of, _uf and _nan outputs.
				if (first_exp == null) {
					first_exp = outport;
					cur_link_name = outport.local.name + "_";
					different_exp = outport.local.clock_delay;
				} else {	// not first output
					new_link_name = outport.local.name;
					if (new_link_name == cur_link_name + "exp" || new_link_name == cur_link_name + "of" || new_link_name == cur_link_name + "uf" || new_link_name == cur_link_name + "nan") {
						similar_exp.Add( outport );
						if (outport.local.clock_delay > different_exp)
							different_exp = outport.local.clock_delay;
					}
					else {
						if (similar_exp.Count > 0) {	// delay the group to its largest clock delay
							// Every member is padded up to the slowest member's clock delay, so
							// each gets the difference as its register count.
							ins_outregs( module, first_exp, different_exp - first_exp.local.clock_delay, list );
							foreach (WirePair link in similar_exp)
								ins_outregs( module, link, different_exp - link.local.clock_delay, list );
						}
						first_exp = outport;
						cur_link_name = outport.local.name + "_";
						different_exp = outport.local.clock_delay;
						similar_exp.Clear(  );	// removes all items form list.
					}
				}
			}
			// The last group has no following output to close it, so it is flushed here.
			if (similar_exp.Count > 0) {
				ins_outregs( module, first_exp, different_exp - first_exp.local.clock_delay, list );
				foreach (WirePair link_ptr_tmp in similar_exp)
					ins_outregs( module, link_ptr_tmp, different_exp - link_ptr_tmp.local.clock_delay, list );
			}
		}

		// insert registers, to be used by make_pipe and sync_link.
		public void ins_outregs( Module module, WirePair outport, int count, IndentedList list )
		{
			Wire tmp_wire = null, new_wire = null;
			Node tmp_node;
			String tmp_name;
			ModWire tmp_mod_wire = null;

			tmp_node = null;
			tmp_name = null;
			// A zero or negative count needs no work and ends the recursion.
			if (count <= 0) {
				// no delays needed
			} else if (outport.io || outport.local == null) {
				list.Add( "*** error(ins_outregs): not outport or null local pointer" );
			} else {
				tmp_wire = outport.local;
				if (tmp_wire != null && tmp_wire.width != 0)
				{
					// start_wire remembers the untouched original, so that at the end of the chain
					// the original name can go to the last register.
					if (tmp_wire.tim_gen == 0) {
						start_wire = tmp_wire;
					}
					// A wire can be registered in place only when it has a driver, no register
					// yet, no internal users and this port as its only outport.
					if (tmp_wire.src != null && !tmp_wire.registered && tmp_wire.dests.Count == 0
						&& tmp_wire.outports.Count == 1) {
						// edit the wire
						tmp_wire.registered = true;
						tmp_wire.clock_delay += 1;
						tmp_wire.logic_delay = 0d;
						ins_outregs( module, outport, count - 1, list );
					} else if (tmp_wire.delaied_wire != null) {
						// replace the outport ptr
						tmp_wire.outports.Remove( outport );					// remove it from original
						tmp_wire.delaied_wire.outports.Add( outport );  // put it in the new port
						// replace link in wirepair
						outport.local = tmp_wire.delaied_wire;
						ins_outregs( module, outport, count - 1, list );
					} else
					{
						// new wire
						new_wire = new Wire( tmp_wire.abs_name + "_t" + (tmp_wire.tim_gen + 1) + "b", module );
						new_wire.tim_gen = tmp_wire.tim_gen + 1;
						tmp_wire.delaied_wire = new_wire;
						// new modwire
						tmp_mod_wire = module.mod_wire( tmp_wire, 0, 0 );
						// new node
						tmp_node = new Node( new_wire, 1 );
						tmp_node.right_wires.Add( tmp_mod_wire );
						module.nodes.Add( tmp_node );
						// fill in all the data
						new_wire.copy( tmp_wire );
						new_wire.registered = true;
						new_wire.logic_delay = 0d;
						new_wire.clock_delay = tmp_wire.clock_delay + 1;
						// move the outport to the new wire
						tmp_wire.outports.Remove( outport );
						new_wire.outports.Add( outport );
						// replace link in wirepair
						outport.local = new_wire;
						if (count > 1)		// not the last item in this row
						{
							ins_outregs( module, outport, count - 1, list );
						} else if (start_wire != null)		// last value, switch names around
						{
							tmp_name = new_wire.name;
							new_wire.name = start_wire.name;
							start_wire.name = tmp_name;
							start_wire = null;
						}
					}
				}
			}
		}
		
		// Open File for output, checks if existing name can be used, otherwise looks up file.
		public StreamWriter open_outfile( String file_name, String filter, String title )
		{
			SaveFileDialog savfi;
			StreamWriter chkfile= null;
			savfi = null;

			// If the given name cannot be opened, the user can cancel or pick another file; a null
			// return means nothing was opened.
			try {		// try using the existing name
				chkfile = new StreamWriter( file_name );
			} catch( Exception ) {
				// operation cancelled
				if (MessageBox.Show( "*** error: file cannot open ***\r\n", title, MessageBoxButtons.OKCancel ) == DialogResult.Cancel)
					return null;
				// use saver
				savfi = new SaveFileDialog(  );
				savfi.Filter = filter;
				if (savfi.ShowDialog(  ) != DialogResult.OK)
					return null;
				chkfile = new StreamWriter( savfi.FileName );
			}
			return chkfile;
		}

		// Open new file for output
		public StreamWriter new_outfile( String filter, String title )
		{
			SaveFileDialog savfi=null;
			savfi = new SaveFileDialog(  );
			savfi.Filter = filter;
			StreamWriter returned_0;
			if (savfi.ShowDialog(  ) != DialogResult.OK) {
				returned_0 = null;
			} else
				returned_0 = new StreamWriter( savfi.FileName );
			return returned_0;
		}

		// check the module by running the input test ranges, results go to a csv file and the datagrid
		public void checker(  )
		{	
			int int_tmp, dummy_clock;
			Wire tmp = null;
			String fileName, atmp, content;
			List<String> strg_out;
			String[] col_name;
			long data_no, value_next, value, cases, skip, checks, update_count, per_update;
			double total_cases, spacing, limit;
			IndentedList out_list;
			StreamWriter fileStream;
			Random x;
			fileStream = null;

			// open a csv file 
			if (top_name != "")
				fileName = top_name + ".csv";
			else
				fileName = "temp.csv";
			chkfile = open_outfile( fileName, "csv file|*.csv|all files|*.*", "checker" );
			if (chkfile == null)
				return;
			// disable some gui objects
			button4.Enabled = false;
			menuStrip1.Enabled = false;
			panel1.Enabled = false;
			// start up the datagrid
			dataGridView1.Rows.Clear(  );
			dataGridView1.Visible = true;
			// collect all test vectors, create test vector list
			if (test_vectors == null) {
				test_vectors = new List<Wire>(  );
			}
			test_vectors.Clear(  );
			// collect all results (make output header)
			if (test_results == null) {
				test_results = new List<Wire>(  );
			}
			test_results.Clear(  );     // tests and results
			// Search input definitions for user-set start, end, and step on variables
			foreach (WirePair tmp_io in dummy_module.modules[0].inports) {
				tmp = tmp_io.local;
				// Inactive inputs are skipped only when they have width; zero-width inputs are
				// always kept as vectors.
				if (!tmp.active && tmp.width != 0) continue;
				test_vectors.Add( tmp );	// store test vectors
				// Without user limits, every value from minimum to maximum in steps of 1 is
				// tested.
				if (!tmp.check_cond_set) {	// no condition set by the user, use the full range
					tmp.from = tmp.minimum;
					tmp.to = tmp.maximum;
					tmp.step = 1;
				}
				tmp.value = tmp.from;
				tmp.done = true;
			}
			// die on no data
			if (test_vectors.Count == 0) {
				MessageBox.Show( "no test vectors", "checker", MessageBoxButtons.OK );
				disp( "vlog" );
				menuStrip1.Enabled = true;
				panel1.Enabled = true;
				button2.Enabled = false;
				chkfile.Close(  );
				return;
			}
			// create expected results list
			foreach (WirePair tmp_io in dummy_module.modules[0].outports) {
				// Zero-width outputs are kept even without a driver, so the columns still line up.
				if (tmp_io.local.src != null || tmp_io.local.inport != null || tmp_io.local.width == 0)
					test_results.Add( tmp_io.local );
			}
			// output header for csv file
			atmp = "      ";
			content = null;
			strg_out = new List<String>(  );		// used for datagrid output
			foreach (Wire vect in test_vectors) {
				content = vect.name + "+" + vect.bias;
				chkfile.Write( content + ", " );
				strg_out.Add( content );
				// An exponent column directly after its mantissa gets an extra column for the
				// combined value, matching check_test_vector.
				if (vect.name == atmp + "_exp") {
					content = "(" + atmp + ")";
					chkfile.Write( content + ", " );
					strg_out.Add( content );
				}
				atmp = vect.name;
			}
			foreach (Wire result in test_results) {
				content = result.name + "+" + result.bias;
				chkfile.Write( content + ", " );
				strg_out.Add( content );
				if (result.name == atmp + "_exp") {
					content = "(" + atmp + ")";
					chkfile.Write( content + ", " );
					strg_out.Add( content );
				} else
					atmp = result.name;
			}
			chkfile.Write( "\r\n" );
			dataGridView1.ColumnCount = strg_out.Count;
			col_name = new String[strg_out.Count];
			for (int_tmp = 0; int_tmp < strg_out.Count; int_tmp++)
				col_name[int_tmp] = strg_out[int_tmp];
			dataGridView1.Rows.Add( col_name );	// write header for datagrid
			// begin sim preparations
			out_list = new IndentedList(  );
			radioButton5.Enabled = false;
			// Running this many extra clocks after the last vector lets the results still inside
			// the pipeline come out.
			dummy_clock = calc_dummy_clock( dummy_module.modules[0] );
			next_vector( dummy_clock, out_list );
			x = new Random(  );
			total_cases = 1d;	// get total number of possible cases
			foreach (Wire vect in test_vectors) {
				data_no = 0;
				value_next = 0;
				// numbers of possible values
				for (value = vect.from; value <= vect.to; value += vect.step) {
					data_no += 1;
					if (data_no <= value_next)
						break;
					value_next = data_no;
				}
				total_cases *= data_no;
			}
			total_cases += dummy_clock;		// clocks needed to flush the pipeline
			update_count = 0;
			cases = eiviron.checker_cases;
			// The mean gap between random samples is chosen so that about cases samples cover
			// total_cases; with 1000 of 100 the gap is 9.
			spacing = total_cases / cases - 1d;		// mean distance between random samples
			skip = 0;
			progressBar1.Value = 0;
			progressBar1.Maximum = (progressBar1.Width / 20) + 1;		// so the progress bar actually can reach 100 percent
			if (total_cases > cases)		// limit to number of checks performed
				limit = cases;
			else
				limit = total_cases;
			per_update = (long)(limit / progressBar1.Maximum);	// number of iterations per update (progress bar)
			checks = 0;
			do {
				if (total_cases > cases) {	// too many cases, sample randomly
					if (skip <= 0) {
						if (checks++ > cases)
							break;
						// The skip is drawn uniformly in [0, 2*spacing), so its mean is the
						// spacing.
						skip = (long)(x.NextDouble() * 2d * spacing);
					} else {
						skip -= 1;
						// Skipped cases still advance the vectors and the clock through the while
						// condition, but are not evaluated.
						continue;
					}
				}
				if (update_count++ > per_update) {
					if (progressBar1.Value < progressBar1.Maximum) {
						progressBar1.Value = progressBar1.Value + 1;
						Application.DoEvents(  );
					}
					update_count = 0;
				}
				// done flags are cleared first, and then the inputs are marked done, so evaluation
				// starts from the inputs on each cycle.
				undone_module( dummy_module.modules[0] );
				foreach (Wire vect in test_vectors)
					wire_done( vect, out_list );
				check_test_vector( out_list, fileStream );
				// The clock is stepped after the output is written, so registers take this cycle's
				// values for the next one.
				clock_module( dummy_module.modules[0] );
			} while (next_vector( -1, out_list ));
			// pass final values through the module
			progressBar1.Value = progressBar1.Maximum;
			progressBar1.Refresh(  );
			// wrap up the output handling
			menuStrip1.Enabled = true;
			panel1.Enabled = true;
			chkfile.Close(  );
			disp( "csv" );	// display the csv file
			radioButton2.Enabled = true;
			csvCToolStripMenuItem1.Enabled = true;
			if (out_list.list.Count != 0) {
				log_text = out_list.report(  );
				radioButton5.Enabled = true;
				disp( "log" );
			}
		}

		// input range test routines
		// largest clock delay in the module and its submodules
		public int calc_dummy_clock( Module module )
		{
			int tmp_int, max_int;
			max_int = 0;
			foreach (Node tmp_node in module.nodes) {
				if (tmp_node.left_wire != null && tmp_node.left_wire.clock_delay > max_int)
					max_int = tmp_node.left_wire.clock_delay;
			}
			foreach (Module modPtr in module.modules) {
				tmp_int = calc_dummy_clock( modPtr );
				if (tmp_int > max_int)
					max_int = tmp_int;
			}
			return max_int;
		}

		// a non-negative dummy_clock sets the number of extra clocks after the last vector
		public bool next_vector( int dummy_clock, IndentedList list )
		{
			bool returned_1;
			if (dummy_clock >= 0) {
				// A non-negative argument only loads the flush counter, so the first vector is
				// kept.
				Module1.bz = dummy_clock;
				returned_1 = true;
			} else if (inc_vector_value( 0, list ))
				returned_1 = true;
			else {
				// When all vectors have run out, the loop goes on for bz more cycles while the
				// inputs are held at their last values.
				int LimitCount = Module1.bz;
				Module1.bz -= 1;
				if (LimitCount > 0) 
					returned_1 = true;
				else
					returned_1 = false;
			}
			return returned_1;
		}

		/// <summary>
		/// This works like an odometer: index 0 turns fastest and carries into the next index when
		/// it passes 'to'.
		/// </summary>
		public bool inc_vector_value( int index, IndentedList list )
		{
			bool returned_2;
			if (index >= test_vectors.Count) {
				list.Add( "*** error(inc_vector_value): index(" + index + ") > vector_count(" + test_vectors.Count + ")" );
				returned_2 = false;
			} else if (test_vectors[index].value + test_vectors[index].step <= test_vectors[index].to) {
				test_vectors[index].value += test_vectors[index].step;
				returned_2 = true;
			} else {
				test_vectors[index].value = test_vectors[index].from;	// reset minimum
				if (index >= test_vectors.Count - 1) {		// beyond end of list
					// After the last carry every input is set to its 'to' value, so the flush
					// cycles repeat the final vector.
					foreach (Wire tmp in test_vectors)
						tmp.value = tmp.to;
					returned_2 = false;
				} else
					returned_2 = inc_vector_value( index + 1, list );
			}
			return returned_2;
		}

		// vector checker routines
		public void undone_module( Module module )
		{
			foreach (WirePair tmp in module.inports) {
				if (tmp.external != null)
					tmp.external.done = false;
				if (tmp.local != null)
					tmp.local.done = false;
			}
			foreach (WirePair tmp in module.outports) {
				if (tmp.external != null)
					tmp.external.done = false;
				if (tmp.local != null)
					tmp.local.done = false;
			}
			foreach (Node tmp_node in module.nodes)
				undone_node( tmp_node );
			foreach (Module module_ptr in module.modules)
				undone_module( module_ptr );
		}

		public void undone_node( Node node )
		{
			node.done = false;
			if (node.left_wire != null) {
				node.left_wire.done = false;
				foreach (ModWire ptr in node.right_wires) {
					if (ptr.wire != null)
						ptr.wire.done = false;
				}
			}
		}
		
		// prints out test vectors and the resulting outputs
		public void check_test_vector( IndentedList list, StreamWriter file )
		{
			String test_line;
			List<String> strg_out;
			int int_tmp;
			String lmp;
			Int64 ii;
			double tmp_real;
			String[] col_name;
			test_line = "";
			foreach (Wire item in test_vectors)
				test_line += item.name + "(" + item.value + ") ";
			// display some debugging information
			if (file != null) file.WriteLine( "------------------------------------" );
			if (file != null) file.WriteLine( test_line );
			if (file != null) file.WriteLine( "------------------------------------" );
			// evaluate until no more wires can be set
			while (test_wire_value( dummy_module.modules[0], list, file ))
				;
			// output it into the CSV file, interleaving exponent values
			lmp = "      "; ii = 0; strg_out = new List<String>(  );
			foreach (Wire tmp in test_vectors) {
				test_line = "" + (tmp.value + tmp.bias);
				chkfile.Write( test_line + ", " );
				strg_out.Add( test_line );
				if (tmp.name == lmp + "_exp") {
					// ii holds the previous column's value, so an exponent column shows mantissa *
					// 2^exp.
					tmp_real = ii * Uty.fexp2( tmp.value + tmp.bias );
					test_line = "" + tmp_real;
					chkfile.Write( test_line + ", " );
					strg_out.Add( test_line );
				} else
					lmp = tmp.name;
				ii = tmp.value + tmp.bias;
			}
			foreach (Wire tmp in test_results) {
				test_line = "" + (tmp.value + tmp.bias);
				chkfile.Write( test_line + ", " );
				strg_out.Add( test_line );
				if (tmp.name == lmp + "_exp") {
					tmp_real = ii * Uty.fexp2( tmp.value + tmp.bias );
					test_line = "" + tmp_real;
					chkfile.Write( test_line + ", " );
					strg_out.Add( test_line );
				} else
					lmp = tmp.name;
				ii = tmp.value + tmp.bias;
			}
			chkfile.Write( "\r\n" );	// done, next line
			col_name = new String[strg_out.Count];
			for (int_tmp = 0; int_tmp < strg_out.Count; int_tmp++)
				col_name[int_tmp] = strg_out[int_tmp];
			dataGridView1.Rows.Add( col_name );	// write to datagrid
		}

		// evaluates the node once all its inputs are done
		public bool test_wire_value( Node node, IndentedList list, StreamWriter file )
		{
			Int64 out_value, mask;
			if (node.done || node.left_wire == null)
				return false;
			// The mask is 2^width - 1; a width of 8 gives 255.
			mask = Uty.exp2( (long)node.left_wire.width, "test_wire_value", list ) - 1;
			foreach (ModWire tpm_node in node.right_wires) {
				// Zero-width inputs are constants and never wait.
				if (tpm_node.wire != null && tpm_node.wire.width == 0)
					continue;
				if (tpm_node != null && tpm_node.wire != null && !set_wire_done( tpm_node.wire, list, 0 ))
				{
					if (file != null) file.WriteLine( "right_wire(" + tpm_node.wire + ") not ready" );
					return false;
				}
			}
			out_value = eval_node( node, list, file );
			// set left output with value returned
			node.left_wire.let_value( out_value );
			if (file != null) file.WriteLine( "left_wire(" + node.left_wire.name + ") set as " + out_value );
			node.done = true;
			node.left_wire.done = true;
			return true;
		}
	}

}
